Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports ZendaTec
Imports SyncCommonLib
Imports SyncDBLib.DBTables

Partial Public Class SyncPreview
    Inherits Telerik.Windows.Controls.RadRibbonWindow
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Declarations"
    Private Const ModuleName As String = "PreviewForm"
    ''' <summary>
    ''' Data context for both the status bar and the busy indicator, created in SyncPreview_Loaded.
    ''' BuildFileList writes its messages from a background task, and the bound controls pick the
    ''' values up through this object.
    ''' </summary>
    Friend cStatusBarMsg As StatusBarMsg = Nothing
    ''' <summary>
    ''' Last tree node the user selected. btnFilterItemsDropDown_Closed reads its RelationId and
    ''' NodeId to rebuild the file list after the filter checkboxes change, and does nothing while
    ''' it is still Nothing.
    ''' </summary>
    Friend SelectedFolder As TreeNodeItem = Nothing
    ''' <summary>
    ''' Name and id of the relation whose root paths are currently listed in the path filter;
    ''' BuildFilterPathsColl sets both every time it rebuilds that list.
    ''' </summary>
    Friend SelectedRelation As String = ""
    Friend SelectedRelationId As String = ""
    ''' <summary>
    ''' One RootPathItem per root path of the current relation, in RootNumber order, all checked
    ''' when built. BuildFileList keeps a Preview row only if some checked item matches one of the
    ''' row's root numbers; when the list is Nothing or empty, no path filtering happens at all.
    ''' </summary>
    Friend FilterPathList As ObservableCollection(Of RootPathItem)
    ''' <summary>
    ''' When ProcessOverrideRequest runs without asking for paths, this is reset to -1 and
    ''' OverrideDestRootIndexes is cleared; with AlterAllPaths the list is then filled with 1 to N,
    ''' one entry for each root path of the selected relation.
    ''' </summary>
    Friend OverrideSourcePathIndex As Integer
    Friend OverrideDestRootIndexes As New List(Of Integer)
    ''' <summary>
    ''' Always replaced together with FileGrid.ItemsSource by _SetFileGridItemsSource, so it points
    ''' at the collection the grid is showing.
    ''' </summary>
    Private m_CurrentFileGridObjects As ObservableCollection(Of FilePreviewItem)
    Private m_TreeNodeCollection As New ObservableCollection(Of TreeNodeItem)
    Private m_NumFiles As Integer
    Private m_NumBytesToCopy As Long

    'Properties used for selecting data from the Jet database
    Private m_jetConnection As System.Data.OleDb.OleDbConnection = Nothing
    Private m_jetCommand As System.Data.OleDb.OleDbCommand = Nothing
    Private m_jetReader As System.Data.OleDb.OleDbDataReader = Nothing
    Private m_CurReaderPos As Integer = 0               'The current location of the data reader

    Private m_MaxQuerySize As Integer = 5000            'Maximum number of rows to return in 1 pass
    '   This number represents the batches of records that will be returned.

    Private m_Unloading As Boolean
    ''' <summary>
    ''' Set by SendRunFromPreview once the server has accepted the run request, so that closing the
    ''' window afterwards does not also send a cancel for the same job.
    ''' </summary>
    Private m_SyncFired As Boolean

    ''' <summary>
    ''' Either empty or a fragment of the form " AND (...)" built by BuildFilterSQL; BuildFileList
    ''' pastes it as-is after the RelationId and NodeId conditions of the Preview query.
    ''' </summary>
    Private m_SQLFileFilter As String
    ''' <summary>
    ''' Copied from the Display Folders checkbox by BuildFilterSQL; when False, BuildFileList drops
    ''' any Preview row whose source attributes carry the directory bit.
    ''' </summary>
    Private m_DisplayFolders As Boolean
    ''' <summary>
    ''' Set when a filter checkbox fires its handler and cleared by FilterItemsCommand_Executed when
    ''' the drop-down is not open; the drop-down's Closed handler rebuilds the file list only while
    ''' it is True.
    ''' </summary>
    Private m_FilterItemsChanged As Boolean = False
    ''' <summary>
    ''' Topic id passed to HelpRequested when the Help command runs. BuildTreeView, Actions_GotFocus
    ''' and the override and filter command handlers each set their own value, so F1 opens the topic
    ''' for whatever the user last worked in.
    ''' </summary>
    Friend m_HelpTopicId As String = "0"
    '**********************************************************************


    '******************
    'Code that tracks whether the multiple file selection confirmation has
    'already been answered for a specific select method.
    Friend m_SubMethod As SubFolderMethods = SubFolderMethods.Unknown
    Enum SubFolderMethods
        Unknown = 0
        DontProcess = 1
        ProcessAll = 2
        AskUser = 3
    End Enum

#End Region

    Private Property PreviewEventId As Integer

    ''' <summary>
    ''' Can be called from any thread. Dispatcher.Invoke is synchronous, so a background caller such
    ''' as BuildFileList waits until the indicator has really changed before it carries on.
    ''' </summary>
    Friend Sub SetBusyIndicator(IsBusy As Boolean, ExpandTreeRoot As Boolean)
        If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
            _SetBusyIndicator(IsBusy, ExpandTreeRoot)
        Else
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, Sub() _SetBusyIndicator(IsBusy, ExpandTreeRoot))
        End If
    End Sub

    ''' <summary>
    ''' Besides showing or hiding the indicator, asks WPF to re-run every CanExecute handler,
    ''' because the filter commands are enabled only while the indicator is not busy. The control is
    ''' reached through GlobalsPreview.cSyncPreview, which SyncPreview_Loaded sets.
    ''' </summary>
    Private Sub _SetBusyIndicator(IsBusy As Boolean, ExpandTreeRoot As Boolean)
        GlobalsPreview.cSyncPreview.BusyIndicator.IsBusy = IsBusy
        System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        If ExpandTreeRoot AndAlso GlobalsPreview.cSyncPreview.NodesTree.HasItems Then
            ' ContainerFromItemRecursive returns Nothing when the tree has not generated a
            ' container for the first item yet, so the expand is skipped in that case.
            Dim tni As RadTreeViewItem = NodesTree.ContainerFromItemRecursive(NodesTree.Items(0))
            If tni IsNot Nothing Then tni.IsExpanded = True
        End If
    End Sub

    ''' <summary>
    ''' Same thread marshaling as SetBusyIndicator, so BuildFileList can hand over its finished
    ''' collection from a background task.
    ''' </summary>
    Private Sub SetFileGridItemsSource(NewData As ObservableCollection(Of FilePreviewItem))
        If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
            _SetFileGridItemsSource(NewData)
        Else
            Me.Dispatcher.Invoke(DispatcherPriority.Normal, Sub() _SetFileGridItemsSource(NewData))
        End If
    End Sub
    Private Sub _SetFileGridItemsSource(NewData As ObservableCollection(Of FilePreviewItem))
        ' The grid is detached before the field and the new source are assigned, so it is bound to
        ' no stale collection while m_CurrentFileGridObjects changes.
        FileGrid.ItemsSource = Nothing
        m_CurrentFileGridObjects = NewData
        FileGrid.ItemsSource = NewData
    End Sub

    '-------------------------------------------------------------------------------------------------
    ' Summary:
    ' Main Initialization for SyncPreview
    Public Sub New()
        Dim CmdBinding As CommandBinding

        ' The shared message and trace object must exist before anything else, because the theme
        ' object below, InitializeComponent-driven events and every trace push use it. If a
        ' certain executable is present in the application folder, the product name and id switch
        ' to that variant, and SyncPreview_Initialized later checks the name to change the title
        ' and icon.
        MELRADEXMsgManager4.cMELRADEX = New MELRADEXCommon("SureSync", CType(38, MELRADEXCommon.ProductIds), MELRADEXMsgManager4.MELRADEX_ProductVersion(), MELRADEXMsgManager4.MELRADEX_AssemblyFileVersion(), True, MELRADEXProgramIds.PreviewForm)
        If System.IO.File.Exists(MELRADEXMsgManager4.AppPath & "MigratePro.exe") Then
            MELRADEXMsgManager4.cMELRADEX.ProductName = "MigratePro"
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ProductId = CType(43, MELRADEXCommon.ProductIds)
        End If
        GlobalsPreview.g_WPFThemes = New MELRADEXWPFLib.WPFTheme(MELRADEXMsgManager4.cMELRADEX, Application.Current, "")

        ' This call is required by the designer.
        InitializeComponent()

        ' The grid theme is applied here right after the controls exist and applied again in
        ' SyncPreview_Loaded after the window theme is set.
        GlobalsPreview.g_WPFThemes.SetRadGridviewTheme(FileGrid)

        ' Add any initialization after the InitializeComponent() call.

        CmdBinding = New CommandBinding(ApplicationCommands.Help)
        AddHandler CmdBinding.CanExecute, AddressOf Help_CanExecute
        AddHandler CmdBinding.Executed, AddressOf Help_Executed
        Me.CommandBindings.Add(CmdBinding)
        PreviewEventId = -1

    End Sub

    ''' <summary>
    ''' Gate for the run and all override commands; their CanExecute handlers return False until
    ''' this is True.
    ''' </summary>
    Public Property PreviewIsReady As Boolean

    ''' <summary>
    ''' Items source of the folder tree. BuildTreeView adds one root node per root Nodes row it
    ''' reads for each relation; this property only exposes the same collection.
    ''' </summary>
    Public ReadOnly Property NodesCollection As ObservableCollection(Of TreeNodeItem)
        Get
            Return m_TreeNodeCollection
        End Get
    End Property

#Region "Window Events"

    '-------------------------------------------------------------------------------------------------
    ' Summary:
    ' Control that cleans up when the window closes.
    ' Parameters:
    '   Sender - Calling window
    '   e - window arguments
    Private Sub SyncPreview_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        ' Runs when the window closes for any reason. The order matters: m_Unloading goes first so
        ' SendCancelJob does not call Close again, the job is cancelled only if the run was not
        ' launched, the service set is disposed, then placement and options are saved before the
        ' common object is disposed, and logging stops last in Finally.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SyncPreview_Closed", -2)

            'Indicate that we are unloading this window.
            m_Unloading = True

            ' Closing the window without running counts as cancelling the previewed job.
            If Not m_SyncFired Then SendCancelJob()

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_TerminateProgram = True
            ' ServiceSet is disposed and set to Nothing so no later code in this process sends
            ' through a disposed connection.
            If GlobalsPreview.ServiceSet IsNot Nothing Then
                GlobalsPreview.ServiceSet.Dispose()
                GlobalsPreview.ServiceSet = Nothing
            End If

            ' Reads Width, Height, Top, Left and WindowState of the window being closed, so it has
            ' to run here rather than after teardown.
            RegistryValuesSet()
            GlobalsPreview.cSyncCommon.SyncOptionsSet()
            GlobalsPreview.cSyncCommon.Dispose()
            GlobalsPreview.cSyncCommon = Nothing

        Catch Expt As Exception

            'Display error message
            MELRADEXMsgManager4.MELRADEX_AssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)

        Finally
            '   Terminate trace routine
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
        End Try

    End Sub

    Private Sub SyncPreview_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Fires before Loaded. The thread name shows in the trace, and the log is configured and
        ' started here before the first trace push of this window.
        Dim iReturn As Integer

        Try
            System.Threading.Thread.CurrentThread.Name = "Main Thread"

            ' Set in the constructor when the alternate executable is found; that variant gets its
            ' own title message and icon resource.
            If MELRADEXMsgManager4.cMELRADEX.ProductName = "MigratePro" Then
                Me.Title = MELRADEXMsgManager4.MELRADEX_Msg(5461)
                Me.Icon = System.Windows.Media.Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncStatusD;component/Graphics/MProSyncStatusD.ico", UriKind.RelativeOrAbsolute))
            End If

            ' The file name settings have to be set before LogStart, which opens the log file.
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = MELRADEXMsgManager4.cMELRADEX.ProductTracePrefix & "SyncPreview"
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)

            'Initialize trace routine
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SyncPreview_Initialized", -2)

        Catch Expt As Exception

            'Display error message
            MELRADEXMsgManager4.MELRADEX_AssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)

        Finally
            '   Terminate trace routine
            If MELRADEXMsgManager4.IsMELRADEXCommonInitialized Then MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    '-------------------------------------------------------------------------------------------------
    ' Summary:
    ' Control that initialize data and variables when the window loads
    ' Parameters:
    '   Sender - Calling window
    '   e - window arguments
    Private Sub SyncPreview_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Main setup when the window loads. The window registers itself in
        ' GlobalsPreview.cSyncPreview before AppInit runs, because other code and
        ' _SetBusyIndicator reach the window through that global. If AppInit fails, the window
        ' closes and nothing else is set up.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SyncPreview_Loaded", -2)

            GlobalsPreview.cSyncPreview = Me

            'Initialize variables, environment and procedures
            Dim g As New AppInitializePreview
            'Exit if program not initialized correctly
            If g.AppInit() = False Then
                Me.Close()
                Exit Sub
            End If


            ' Initial status and busy texts; BuildFileList and the cancel command later overwrite
            ' them through the same object.
            cStatusBarMsg = New StatusBarMsg With {
                .StatusMsg = MELRADEX_Msg(6213),
                .FileListStatusMsg = "",
                .BusyIndicatorMessage = MELRADEX_Msg(6211) & MELRADEX_Msg(6212)
            }
            StatusBar.DataContext = cStatusBarMsg
            BusyIndicator.DataContext = cStatusBarMsg

            GlobalsPreview.g_WPFThemes.SetWindowToTheme(Me)
            GlobalsPreview.g_WPFThemes.SetRadGridviewTheme(FileGrid)
            GlobalsPreview.g_WPFThemes.SetPanelToTheme(checksItemsToDisplay, Nothing, Nothing, Nothing, True, True, False)
            GlobalsPreview.g_WPFThemes.SetPanelToTheme(panelFilterPaths, Nothing, Nothing, Nothing, True, True, False)

            ' g_CurrentStatus is shared with code on other threads, so it is written only while
            ' holding g_LockCurrentStatus, the same lock StartJobLog takes.
            SyncLock GlobalsPreview.g_LockCurrentStatus
                GlobalsPreview.g_CurrentStatus.Messages = MELRADEX_Msg(4386) ' Idle
            End SyncLock

            ' Restores the saved size and position before the title is set and before the window
            ' is fitted onto the screen.
            Me.RegistryValuesGet()

            GlobalsPreview.cSyncCommon.SyncOptionsGet()

            'Set the Title on the preview bar
            If Len(GlobalsPreview.ScheduleName) > 0 Then
                ' A schedule name, when present, takes precedence over the relation name in the
                ' title.
                Me.Title = cMELRADEX.ProductName & " - " & GlobalsPreview.ScheduleName
            Else
                Me.Title = cMELRADEX.ProductName & " - " & GlobalsPreview.RelationName
            End If

            MELRADEXWPFLib.WPFScreen.FitOntoScreen(Me)

            ' Lets XAML bindings reach this window's properties, such as RunningArchive and
            ' RunningRestore, whose setters raise PropertyChanged.
            Me.DataContext = Me

        Catch Expt As Exception

            'Display error message
            MELRADEXMsgManager4.MELRADEX_AssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)

        Finally
            '   Terminate trace routine
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub


#End Region

#Region "Command Bar Definitions"

    Private Sub menuExit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Closing triggers SyncPreview_Closed, which sends a cancel for the job unless the run was
        ' already launched.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.menuExit_Click", -2)

            Me.Close()

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            '   Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub


    Private Sub btnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Always opens help at topic id "0", whatever m_HelpTopicId currently holds.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.btnHelp_Click", -2)

            HelpRequested("0")

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub


    Private Sub btnAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.About_Click", -2)

            Dim strSoftwareName As String
            If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.ProductCategoryWanWinSyncPro Then
                strSoftwareName = MELRADEX_Msg(3994)       'WinSync Pro
            Else
                strSoftwareName = MELRADEX_Msg(3415)       'SureSync
            End If

            Dim dlg As New About(cMELRADEX)
            dlg.Owner = Me

            dlg.DisplayAbout(cMELRADEX.ProductName, strSoftwareName, "1997-" + Year(Now).ToString, MELRADEX_ProductVersion() & " (" & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart & ")", "", "", "")

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        End Try

        '   Terminate trace routine
        cMELRADEX.MELRADEX_RoutinePop(iReturn)
    End Sub
    Private Sub btnWebSite_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Hands an address built from the product name to Process.Start, which opens it with the
        ' shell's default handler.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.btnWebSite_Click", -2)

            Process.Start("http://" + cMELRADEX.ProductName + ".com")

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

#End Region

#Region "Nodes Tree Events"

    Private Sub NodesTree_LoadOnDemand(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' When the user expands a node that has no child items, load-on-demand is turned off for
        ' it, which removes its expander so it is not offered again.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.NodesTree_LoadOnDemand", -2)

            Dim node As RadTreeViewItem = DirectCast(e.OriginalSource, RadTreeViewItem)

            If DirectCast(node.Item, TreeNodeItem).Children.Count = 0 Then
                node.IsLoadOnDemandEnabled = False
            End If

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub NodesTree_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Each time a tree node is selected, its folder's preview rows are shown. A root node
        ' (ParentNodeId 0) reloads the root-path filter for its relation first, the action filter
        ' is rebuilt from the checkboxes, and the file list is then read on a background task so
        ' the window stays responsive.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.NodesTree_SelectionChanged", -2)

            If NodesTree.SelectedItem Is Nothing Then
                'Do nothing
            Else

                ' TryCast gives Nothing if the selected item is not a TreeNodeItem.
                Dim item As TreeNodeItem = TryCast(NodesTree.SelectedItem, TreeNodeItem)

                SelectedFolder = item

                If item.ParentNodeId = 0 Then
                    Dim RelationRecord As RelationRootsRow = Nothing
                    ' The root node's relation row is looked up by id; if none is found,
                    ' BuildFilterPathsColl logs that and keeps the previous path list.
                    RelationRecord = GlobalsPreview.cSyncDBAccess.Tables.RelationRoots.FindByRelationId(item.RelationId)
                    BuildFilterPathsColl(RelationRecord)
                End If
                BuildFilterSQL()

                ' The ids are copied into locals so the lambda captures these values and not the
                ' item object, which may change before the task runs.
                Dim RelationId As Integer = item.RelationId
                Dim NodeId As Integer = item.NodeId
                Dim targetAction As System.Action = Sub() Me.BuildFileList(RelationId, NodeId)
                Task.Factory.StartNew(targetAction)
            End If

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub
#End Region

#Region "Filter Items"
    Private Sub btnFilterItemsClearAll_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Only clears the checkboxes. The list is rebuilt later, when the filter drop-down closes
        ' with m_FilterItemsChanged set.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.btnFilterItemsClearAll_Click", -2)

            ' With every box cleared, BuildFilterSQL produces an empty fragment, meaning no action
            ' restriction at all, while m_DisplayFolders becomes False so folder rows are still
            ' hidden.
            chkDisplayAdds.IsChecked = False
            chkDisplayReplaces.IsChecked = False
            chkDisplayDeletes.IsChecked = False
            chkDisplayAlters.IsChecked = False
            chkDisplaySource.IsChecked = False
            chkDisplayNoAction.IsChecked = False
            chkDisplayFolders.IsChecked = False

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub btnFilterItemsSetAll_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' With every box checked, BuildFilterSQL joins the action list, the add, replace and
        ' source conditions with OR, and folder rows are shown.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.btnFilterItemsSetAll_Click", -2)

            chkDisplayAdds.IsChecked = True
            chkDisplayReplaces.IsChecked = True
            chkDisplayDeletes.IsChecked = True
            chkDisplayAlters.IsChecked = True
            chkDisplaySource.IsChecked = True
            chkDisplayNoAction.IsChecked = True
            chkDisplayFolders.IsChecked = True

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

#End Region

#Region "Module Functions"

    Private Sub Help_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Help is always available, whatever has focus.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.Help_CanExecute", -2)

            e.CanExecute = True

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            '  Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub
    Private Sub Help_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.Help_Executed", -2)

            ' e.Handled stops the Help command from routing on to other handlers after the topic
            ' is opened.
            HelpRequested(m_HelpTopicId)
            e.Handled = True

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            '   Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub Actions_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.Actions_GotFocus", -2)
            ' Focus in the actions area switches the Help topic for F1.
            m_HelpTopicId = "82"

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")

        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    '-------------------------------------------------------------------------------------------------
    'Summary:
    'Build the treeview from the Relations and Nodes tables.
    Public Sub BuildTreeView()
        ' Loads one tree root for each relation. For each RelationRoots row, the root Nodes rows
        ' (ParentNodeId 0) are read into the shared Nodes table, each is wrapped as a TreeNodeItem
        ' labelled with the relation name, and the path filter list is rebuilt. Because every pass
        ' rebuilds FilterPathList, after the loop it holds the root paths of the last relation
        ' only.
        Dim iReturn As Integer
        Dim SQLQuery As String


        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.BuildTreeView", -2)
            m_HelpTopicId = "81"

            For Each RelDbRow As RelationRootsRow In GlobalsPreview.cSyncDBAccess.Tables.RelationRoots
                SQLQuery = String.Format("Select * from Nodes Where RelationId={0}" & _
                                            " And ParentNodeId={1}", RelDbRow.RelationId, _
                                            0)

                ' Fills the shared Nodes DataTable, which the loop below reads right away, before
                ' the next relation's query runs.
                GlobalsPreview.cAdoNet.FillDataTable(SQLQuery, Nothing, CommandType.Text, 600, Nothing, Nothing, False, GlobalsPreview.cSyncDBAccess.Tables.Nodes, 0, Nothing, Nothing, False)

                For Each dbNwNode As NodesRow In GlobalsPreview.cSyncDBAccess.Tables.Nodes
                    Dim nNode As New TreeNodeItem(dbNwNode, Nothing)
                    ' The root node shows the relation's name rather than the node's own name.
                    nNode.NodeName = RelDbRow.RelationName
                    Me.m_TreeNodeCollection.Add(nNode)
                Next

                'Build the initial list of RootPaths for the filter list
                BuildFilterPathsColl(RelDbRow)

            Next
            ' NodesTree binds to NodesCollection through this data context.
            NodesTree.DataContext = Me

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------
    'Summary:
    'Read the current file into the list view.

    Public Sub BuildFileList(RelationId As Integer, NodeId As Integer)
        ' Runs on a background task started by tree selection, filter close or an override. It
        ' reloads root paths and rules when the relation changes, reads the filtered Preview rows,
        ' groups them per file, and passes the collection to the grid. The busy indicator stays on
        ' for the whole read and is always turned off in Finally.
        Dim iReturn As Integer
        Dim SQLQuery As String = ""
        Dim PreviewRecord As PreviewRow
        Dim FilePreviewItem As FilePreviewItem
        Dim CurFilterPath As RootPathItem = Nothing
        Dim PreviewCollection As New ObservableCollection(Of FilePreviewItem)

        ' Static, so the value survives between calls and starts at 0. The first call for a
        ' relation, and every switch to another relation, reloads RootPaths and RelationRules;
        ' calls for the same relation reuse the loaded tables.
        Static CurrentRelationId As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.BuildFileList", -2)

            SetBusyIndicator(True, False)
            cStatusBarMsg.StatusMsg = MELRADEX_Msg(5463)         'Reading files from file system
            cStatusBarMsg.FileListStatusMsg = ""
            cStatusBarMsg.BusyIndicatorMessage = MELRADEX_Msg(5464)      'Reading files from file system
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("BuildFileList called for RelationId=" & RelationId & ", NodeId=" & NodeId, True, True)
            End If

            'Refresh the RootPaths dataTable if changing relations
            If RelationId <> CurrentRelationId Then
                ' Ordering by RootNumber matters: a Preview row's 1-based root index n is looked
                ' up as RootPaths(n - 1), so index 2 means the second root path in RootNumber
                ' order.
                SQLQuery = String.Format("Select * from RootPaths Where RelationId={0} Order By RootNumber ", RelationId)
                cAdoNet.FillDataTable(SQLQuery, Nothing, CommandType.Text, 600, Nothing, Nothing, False, GlobalsPreview.cSyncDBAccess.Tables.RootPaths, 0, Nothing, Nothing, False)

                ' RelationRules are loaded so BuildFilePreviewItem can find each row's rule by
                ' relation and rule number and show its method.
                cAdoNet.FillDataTable(String.Format("Select * from RelationRules Where RelationId={0} Order by RuleNumber", RelationId), Nothing, CommandType.Text, 600, Nothing, Nothing, False, GlobalsPreview.cSyncDBAccess.Tables.RelationRules, 0, Nothing, Nothing, False)

                CurrentRelationId = RelationId
            End If

            ' Sorting by FileName first puts every row for one file next to the others, which the
            ' grouping test below depends on; the source and destination index order fixes the
            ' order of the path details. m_SQLFileFilter adds the checkbox conditions, for example
            ' " AND ((FileAction In (...) OR (FileAction <> OrigFileAction)))".
            cAdoNet.FillDataTable(String.Format("Select * from Preview Where RelationId={0} And NodeId={1} {2}  order by FileName, SourceRootIdx, DestRootIdx ", RelationId, NodeId, m_SQLFileFilter), Nothing, CommandType.Text, 600, Nothing, Nothing, False, GlobalsPreview.cSyncDBAccess.Tables.Preview, 0, Nothing, Nothing, False)
            If GlobalsPreview.cSyncDBAccess.Tables.Preview.Count > 0 Then
                Dim CurPreviewItem As FilePreviewItem = Nothing
                Dim CurrentIndex As Integer = 0

                For Each PreviewRecord In GlobalsPreview.cSyncDBAccess.Tables.Preview
                    CurrentIndex += 1

                    ' The busy text is refreshed only on every hundredth row, for example at rows
                    ' 100 and 200 of 250, to limit cross-thread binding updates.
                    If (CurrentIndex Mod 100 = 0) Then      'Update after every 100 files
                        cStatusBarMsg.BusyIndicatorMessage = MELRADEX_Msg(5464) & vbCrLf & String.Format(MELRADEX_Msg(5465), CurrentIndex, GlobalsPreview.cSyncDBAccess.Tables.Preview.Count)
                    End If

                    ' Folder rows, marked by the directory bit in SourceAttr, are kept only when
                    ' Display Folders is checked.
                    If (m_DisplayFolders OrElse (PreviewRecord.SourceAttr And MELRADEX_SYNC_FILE_ATTRIBUTES.DIRECTORY) = 0) Then

                        ' Path filter: each 1-based root index on the row is turned into its
                        ' RootNumber, and a side with no index (0 or less) stays at -1.
                        If FilterPathList Is Nothing = False AndAlso FilterPathList.Count > 0 Then
                            Dim SourceRootNum As Integer = -1
                            Dim DestRootNum As Integer = -1
                            Dim OrigSourceRootNum As Integer = -1
                            Dim OrigDestRootNum As Integer = -1
                            With PreviewRecord
                                If PreviewRecord.SourceRootIdx > 0 Then
                                    SourceRootNum = cSyncDBAccess.Tables.RootPaths(PreviewRecord.SourceRootIdx - 1).RootNumber
                                End If
                                If .DestRootIdx > 0 Then
                                    DestRootNum = cSyncDBAccess.Tables.RootPaths(PreviewRecord.DestRootIdx - 1).RootNumber
                                End If
                                If .OrigSourceRootIdx > 0 Then
                                    OrigSourceRootNum = cSyncDBAccess.Tables.RootPaths(PreviewRecord.OrigSourceRootIdx - 1).RootNumber
                                End If
                                If .OrigDestRootIdx > 0 Then
                                    OrigDestRootNum = cSyncDBAccess.Tables.RootPaths(PreviewRecord.OrigDestRootIdx - 1).RootNumber
                                End If
                            End With

                            Dim PreviewItemInFilter As Boolean = False
                            ' A row passes if any checked path matches any of its four root
                            ' numbers, source, destination, original source or original
                            ' destination. If every path is unchecked, no row can pass and the "no
                            ' files match" placeholder is shown.
                            For Each CurFilterPath In FilterPathList
                                If CurFilterPath.CheckedState = True Then
                                    If CurFilterPath.RootNumber = SourceRootNum OrElse
                                        CurFilterPath.RootNumber = DestRootNum OrElse
                                        CurFilterPath.RootNumber = OrigSourceRootNum OrElse
                                        CurFilterPath.RootNumber = OrigDestRootNum Then
                                        PreviewItemInFilter = True
                                        Exit For
                                    End If
                                End If
                            Next

                            If PreviewItemInFilter = False Then     'No records will be listed for the current path
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("'" & PreviewRecord.FileName & "' skipped due to path filter", True, True)
                                Continue For
                            End If
                        End If

                        ' Grouping rule: a row starts a new grid item unless its FileName equals
                        ' the previous kept row's name, compared case-insensitively. For example
                        ' rows a.txt (source 1, dest 2), A.TXT (source 1, dest 3) and b.txt give
                        ' two items, the first holding details for roots 1, 2 and 3.
                        If CurPreviewItem Is Nothing OrElse Not CurPreviewItem.FileName.Equals(PreviewRecord.FileName, StringComparison.InvariantCultureIgnoreCase) Then
                            CurPreviewItem = Nothing
                        End If

                        FilePreviewItem = BuildFilePreviewItem(PreviewRecord, CurPreviewItem)
                        ' Only a newly created item is added to the collection; a continued item
                        ' is already in it and just gains more path details.
                        If CurPreviewItem Is Nothing Then
                            PreviewCollection.Add(FilePreviewItem)
                        End If
                        CurPreviewItem = FilePreviewItem

                    End If
                Next
                ' Rows existed but all were dropped by the folder or path filters, so one
                ' placeholder item carries the message instead.
                If PreviewCollection.Count = 0 Then
                    FilePreviewItem = New FilePreviewItem With {
                        .FileName = "There are no files that match the filtering specifications"
                    }
                    PreviewCollection.Add(FilePreviewItem)
                End If
            Else
                ' The SQL query returned no rows, either because the folder is empty or because
                ' the action filter excluded everything.
                FilePreviewItem = New FilePreviewItem With {
                    .FileName = "There are no files in the selected folder"
                }
                PreviewCollection.Add(FilePreviewItem)
            End If

            SetFileGridItemsSource(PreviewCollection)

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            ' Runs even after an exception, so the window never stays stuck in the busy state.
            cStatusBarMsg.StatusMsg = MELRADEX_Msg(5442)         'Ready
            cStatusBarMsg.FileListStatusMsg = ""
            SetBusyIndicator(False, False)

            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Public Function BuildFilePreviewItem(PreviewRow As PreviewRow, CurrPreviewItem As FilePreviewItem) As FilePreviewItem
        ' Builds a grid item from one Preview row, or adds that row's details to the item passed
        ' in. With CurrPreviewItem Nothing, a new item gets the row-level fields and the rule
        ' method text; otherwise only the override marker and the per-path details change. Details
        ' are stored in FileDetailsForPaths keyed by the 1-based root index.
        Dim iReturn As Integer
        Dim FilePreviewItem As FilePreviewItem = Nothing

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.BuildFilePreviewItem", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("BuildFilePreviewItem called for '" & PreviewRow.FileName & "'", True, True)
            End If

            If CurrPreviewItem Is Nothing Then
                FilePreviewItem = New FilePreviewItem
                With FilePreviewItem
                    .FileName = PreviewRow.FileName
                    .RelationId = PreviewRow.RelationId
                    .FileId = PreviewRow.FileId
                    .NodeId = PreviewRow.NodeId
                    .ScheduleId = PreviewRow.ScheduleId
                    .EventId = PreviewRow.EventId
                    ' The override marker is read from the first row here and also set again below
                    ' for any later row of the same file that carries the flag.
                    .HasOverrides = (PreviewRow.Flags And MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE) <> 0      'User override flag

                    .RuleNum = PreviewRow.RuleNum
                    .ArchiveFileVerNum = PreviewRow.ArchiveFileVerNum
                    .USN = PreviewRow.USN
                    .QID = PreviewRow.QID
                    .NewFileName = PreviewRow.NewFileName
                    .NewNodeId = PreviewRow.NewNodeId
                    .TriggerRootIdx = PreviewRow.TriggerRootIdx
                    .ArchiveVerPrior = PreviewRow.ArchiveVerPrior
                    .FileHistoryFlags = PreviewRow.FileHistoryFlags
                    .ArchiveType = PreviewRow.ArchiveType
                    .NumVersions = PreviewRow.NumVersions
                    .ArchiveSelVerNum = PreviewRow.ArchiveSelVerNum
                    .SourceRootIdx = PreviewRow.SourceRootIdx

                    ' A row with a source root takes its attributes from the source; a
                    ' destination-only row uses the destination attributes.
                    If .SourceRootIdx > 0 Then
                        .FileAttrs = PreviewRow.SourceAttr
                    Else
                        .FileAttrs = PreviewRow.DestAttr
                    End If

                    ' The subfolder path comes from the node record; if the node cannot be loaded,
                    ' it stays empty instead of failing the row.
                    Dim TargetNode As NodeItem = NodeItem.LoadNodeFromNodeId(PreviewRow.RelationId, PreviewRow.NodeId)
                    If TargetNode IsNot Nothing Then
                        .SubFolder = TargetNode.FullSubFolder
                    Else
                        .SubFolder = ""
                    End If

                    .Style = ""
                End With

                ' If no rule matches the relation and rule number, Method is left unset for this
                ' item.
                Dim RuleRow As RelationRulesRow = cSyncDBAccess.Tables.RelationRules.FindByRelationIdRuleNumber(PreviewRow.RelationId, PreviewRow.RuleNum)
                If Not RuleRow Is Nothing Then
                    With FilePreviewItem
                        ' Turns the rule's method into display text; a method not listed falls to
                        ' Case Else and shows the same text as NotSelected.
                        Select Case RuleRow.Method

                            Case ConflictIndexMethodEnums.PartnerWin
                                .Method = MELRADEX_Msg(1961)      'Partner Wins

                            Case ConflictIndexMethodEnums.MultiMirror
                                .Method = MELRADEX_Msg(728)       'Multi-Mirror

                            Case ConflictIndexMethodEnums.LastAccess
                                .Method = MELRADEX_Msg(2071)      'Last Accessed

                            Case ConflictIndexMethodEnums.Archive
                                .Method = MELRADEX_Msg(2069)      'Archive

                            Case ConflictIndexMethodEnums.LargerSize
                                .Method = MELRADEX_Msg(2072)      'Larger Size

                            Case ConflictIndexMethodEnums.MELRADEXSchedule
                                .Method = MELRADEX_Msg(5469)

                            Case ConflictIndexMethodEnums.SubFolderRelation
                                .Method = MELRADEX_Msg(4070)

                            Case ConflictIndexMethodEnums.CaptureChanges
                                .Method = MELRADEX_Msg(2067)      'Capture Changes

                            Case ConflictIndexMethodEnums.SourceOnly
                                .Method = MELRADEX_Msg(1763)      'Source Only

                            Case ConflictIndexMethodEnums.MultiMaster
                                .Method = "Multi-Mirror"

                            Case ConflictIndexMethodEnums.MostRecent
                                .Method = MELRADEX_Msg(2070)      'Most Recent

                            Case ConflictIndexMethodEnums.Migrate
                                .Method = MELRADEX_Msg(6451)

                            Case ConflictIndexMethodEnums.MigrateToDestExcept
                                .Method = MELRADEX_Msg(6452)

                            Case ConflictIndexMethodEnums.ChangeTracking
                                .Method = MELRADEX_Msg(6453)

                            Case ConflictIndexMethodEnums.NewerFile
                                .Method = MELRADEX_Msg(1767)

                            Case ConflictIndexMethodEnums.NotSelected
                                .Method = MELRADEX_Msg(1851)      'None

                            Case Else
                                .Method = MELRADEX_Msg(1851)      'None

                        End Select
                    End With
                End If
            Else
                FilePreviewItem = CurrPreviewItem
            End If

            ' Any row of the group that carries the override flag replaces the method text, even
            ' if the first row did not have it.
            If (PreviewRow.Flags And MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE) <> 0 Then
                FilePreviewItem.HasOverrides = True
                FilePreviewItem.Method = "(Overridden)"
            End If

            'Build the source information into the FilePreviewItem
            Dim SrcRootIdx As Integer = PreviewRow.SourceRootIdx
            ' Only -1 switches to the original source index, so a row whose source has gone still
            ' shows the original source path; 0 or other values stay as they are and fail the
            ' range test below.
            If SrcRootIdx = -1 Then SrcRootIdx = PreviewRow.OrigSourceRootIdx
            ' Guards the RootPaths(SrcRootIdx - 1) lookup: the index must fall in 1 to the number
            ' of loaded root paths.
            If SrcRootIdx > 0 AndAlso SrcRootIdx <= cSyncDBAccess.Tables.RootPaths.Count Then
                Dim SrcForPaths As FileDetailsForPath = Nothing

                ' Source details are written only the first time a root index appears for this
                ' file; later rows with the same source root leave them as they are.
                If FilePreviewItem.FileDetailsForPaths.TryGetValue(SrcRootIdx, SrcForPaths) = False Then
                    SrcForPaths = New FileDetailsForPath
                    FilePreviewItem.FileDetailsForPaths.Add(SrcRootIdx, SrcForPaths)
                    With SrcForPaths
                        .ModDate = PreviewRow.SourceModDate
                        .CreateDate = PreviewRow.SourceCreateDate
                        .FileSize = CLng(PreviewRow.SourceFileSize)
                        .Attr = PreviewRow.SourceAttr
                        .FileAction = PreviewRow.FileAction
                        .IsSourcePath = True

                        ' When the index came from the original source fallback, the entry is
                        ' shown as a plain path with no action, not as the current source.
                        If PreviewRow.SourceRootIdx <= 0 Then
                            .FileAction = 0
                            .IsSourcePath = False
                        End If

                        .RootPath = RootPathDisplay(cSyncDBAccess.Tables.RootPaths(SrcRootIdx - 1))
                        ' The entry stores its own root index even though it describes a source,
                        ' so every entry knows which root it belongs to.
                        .DestRootIdx = SrcRootIdx
                        .Style = "StyleActionSourceIcon"
                        .Flags = PreviewRow.Flags
                    End With
                End If
            End If

            'Build the destination information into the FilePreviewItem
            If PreviewRow.DestRootIdx > 0 AndAlso PreviewRow.DestRootIdx <= cSyncDBAccess.Tables.RootPaths.Count Then
                ' Unlike the source case, the destination entry is always overwritten, including
                ' an entry already made as a source for the same root index, so the last row
                ' naming this destination decides what is shown.
                Dim DestRootIdx As Integer = CInt(PreviewRow.DestRootIdx)
                Dim DestForPath As FileDetailsForPath = Nothing

                If FilePreviewItem.FileDetailsForPaths.TryGetValue(DestRootIdx, DestForPath) = False Then

                    DestForPath = New FileDetailsForPath
                    FilePreviewItem.FileDetailsForPaths.Add(DestRootIdx, DestForPath)

                End If

                With DestForPath
                    .ModDate = PreviewRow.DestModDate
                    .CreateDate = PreviewRow.DestCreateDate
                    .FileSize = CLng(PreviewRow.DestFileSize)
                    .Attr = PreviewRow.DestAttr
                    .RootPath = RootPathDisplay(cSyncDBAccess.Tables.RootPaths(PreviewRow.DestRootIdx - 1))
                    .DestRootIdx = PreviewRow.DestRootIdx
                    .FileAction = PreviewRow.FileAction
                    .Flags = PreviewRow.Flags

                    ' A Replace or Move whose destination modification date is at or before the
                    ' sentinel date in the code is shown with the Add icon; the stored FileAction
                    ' keeps the original value.
                    Dim RowAction As FileTaskRequest.ActionRequests = CType(PreviewRow.FileAction, FileTaskRequest.ActionRequests)
                    Select Case RowAction
                        Case FileTaskRequest.ActionRequests.FileTask_Replace,
                             FileTaskRequest.ActionRequests.FileTask_Move

                            If .ModDate <= #1/1/1900# Then       'This code is used to handle replacing non-existent files
                                RowAction = FileTaskRequest.ActionRequests.FileTask_Add
                            End If
                    End Select

                    .IsSourcePath = False
                    ' Any destination with a real action marks the whole file row with the "some
                    ' action" style; NoAction leaves the row style as it was.
                    .Style = GetFileActionIconString(CInt(RowAction))
                    If RowAction <> FileTaskRequest.ActionRequests.FileTask_NoAction Then
                        FilePreviewItem.Style = "StyleSomeActionIcon"
                    End If
                End With
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("FilePreviewItem built for " & FilePreviewItem.FileName, True, True)
            End If

        Catch Expt As System.Exception
            GlobalsPreview.PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

        Return FilePreviewItem
    End Function

    Private Sub BuildFilterPathsColl(CurRelation As RelationRootsRow)
        ' Rebuilds the root-path filter list for one relation. The same collection instance is
        ' reused and cleared, and lbFilterPaths is bound to it, so the list box shows the new
        ' paths. A Nothing row is logged and leaves the previous list and the global relation id
        ' untouched.
        Dim iReturn As Integer
        Dim RootNumber As Integer = 0
        Dim cRecord As RootPathsRow = Nothing
        Dim dView As DataView = Nothing
        Dim CurFilterPath As RootPathItem = Nothing

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.BuildFilterPathsColl", -2)

            If CurRelation Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("********** RelationRootsRow not passed.", True, True)
                End If
                Exit Sub
            End If
            ' Sets the shared relation id, which SendRunFromPreview later passes to the launched
            ' program.
            GlobalsPreview.RelationId = CurRelation.RelationId

            If FilterPathList Is Nothing = True Then FilterPathList = New ObservableCollection(Of RootPathItem)
            FilterPathList.Clear()

            lbFilterPaths.ItemsSource = FilterPathList
            RootNumber = 0
            SelectedRelation = CurRelation.RelationName
            SelectedRelationId = CurRelation.RelationId.ToString
            FilterPathsRelation.Text = SelectedRelation

            dView = New DataView(cSyncDBAccess.Tables.RootPaths)
            ' The view keeps only this relation's root paths, sorted by RootNumber. RootPathIndex
            ' counts 1, 2, 3 in that order, so root numbers 1, 3 and 4 get indexes 1, 2 and 3, the
            ' same positions BuildFileList uses for RootPaths(n - 1).
            dView.RowFilter = String.Format("RelationId = '{0}'", CurRelation.RelationId)
            dView.Sort = "RootNumber"

            For Each cRecordX As Object In dView
                cRecord = CType(CType(cRecordX, DataRowView).Row, RootPathsRow)
                CurFilterPath = New RootPathItem
                CurFilterPath.RootPath = RootPathDisplay(cRecord)
                ' Every path starts checked, so a freshly selected relation shows rows from all of
                ' its paths.
                CurFilterPath.CheckedState = True                     'Starts with all Root Paths checked
                CurFilterPath.RootNumber = cRecord.RootNumber
                RootNumber = RootNumber + 1
                CurFilterPath.RootPathIndex = RootNumber
                FilterPathList.Add(CurFilterPath)
            Next

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub
#End Region

#Region "Messaging from Status Server"

    Private Function RootPathDisplay(RootPathsRow As RootPathsRow) As String
        ' Prefixes the server name in brackets when the root path's AgentId matches a Servers row,
        ' giving "[ServerName]RootPath"; otherwise the bare path is returned.
        Dim ServerRecord As ServersRow = cSyncDBAccess.Tables.Servers.FindByServerId(RootPathsRow.AgentId)

        If ServerRecord Is Nothing Then
            Return RootPathsRow.RootPath
        Else
            Return String.Format("[{0}]{1}", ServerRecord.ServerName, RootPathsRow.RootPath)
        End If

    End Function

#End Region

#Region "Send Messages to StatusServer"

    Private Sub SendCancelJob()
        ' Asks the status server to cancel the previewed job. It returns early when there is no
        ' job id, no server connection, or a cancel already under way; g_CancellingPreview is set
        ' before sending so the run and cancel commands disable themselves. Whatever happens,
        ' including the early return, Finally closes the window unless it is already closing and
        ' turns off the busy indicator.
        Dim iReturn As Integer
        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SendCancelJob", -2)

            If g_JobIdForJob = Guid.Empty OrElse
                StatusServer Is Nothing OrElse
                g_CancellingPreview = True Then Exit Sub

            g_CancellingPreview = True
            Dim CmdRequest As New CommandRequest
            With CmdRequest
                .CommandText = ""
                .CommandType = CommandRequest.CommandTypes.ServerCommand_CancelJob
                ' The database GUID string is parsed into a Guid; a malformed value throws and
                ' lands in the Catch below.
                .DBGuid = New Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(False))
                .FolderId = 0
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = GlobalsPreview.SecurityUserGroups
            End With
            StatusServer.StatusSendCommand(CmdRequest)

            If CmdRequest.ExData IsNot Nothing Then
                Dim exData As MELRADEXExceptionData = CmdRequest.ExData
                Dim DisplayInMe As System.Windows.Controls.ContentControl = Me
                ' While the window is unloading, the alert gets no owner window.
                If m_Unloading Then DisplayInMe = Nothing
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4388) & vbCrLf & exData.Message, DisplayInMe, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                exData = Nothing
            End If

            'Set syncing to False
            g_JobIdForJob = Guid.Empty

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")

        Finally
            ' Called from the Cancel command, this closes the window; SyncPreview_Closed then
            ' calls back here, and the guard returns at once because g_CancellingPreview is
            ' already True.
            If Not m_Unloading Then Me.Close()
            Me.SetBusyIndicator(False, False)
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub SendRunFromPreview()
        ' Releases the previewed job. The server is told the preview is accepted; on a server
        ' error an alert is shown and the window stays open. On success m_SyncFired is set, an
        ' external program is started with an argument string built from the current schedule or
        ' relation, trace options, log folder, machine, user, job id and ids, and the window
        ' closes.
        Dim iReturn As Integer
        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SendRunFromPreview", -2)

            If g_JobIdForJob = Guid.Empty OrElse
                StatusServer Is Nothing Then Exit Sub

            Dim CmdRequest As New CommandRequest
            With CmdRequest
                .CommandText = ""
                .CommandType = CommandRequest.CommandTypes.ServerCommand_FilePreviewSyncOK
                .DBGuid = New Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(False))
                .FolderId = 0
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = GlobalsPreview.SecurityUserGroups
            End With
            StatusServer.StatusSendCommand(CmdRequest)

            If CmdRequest.ExData IsNot Nothing Then
                Dim exData As MELRADEXExceptionData = CmdRequest.ExData
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(5476) & vbCrLf & exData.Message, Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                exData = Nothing
                ' The window stays open and m_SyncFired stays False, so closing it later still
                ' sends a cancel.
                Exit Sub
            End If


            'Set Syncing to True to disable further activity on this screen
            m_SyncFired = True

            Dim RunCmd As New System.Text.StringBuilder(128)
            With RunCmd
                .Append("/XP ")

                ' A schedule name takes precedence over the relation name. Embedded double quotes
                ' are doubled inside the quoted value, so a name a"b becomes /S"a""b".
                If GlobalsPreview.ScheduleName.Length > 0 Then
                    .Append("/S""")
                    .Append(Replace(GlobalsPreview.ScheduleName, """", """"""))
                    .Append("""")
                Else
                    .Append("/R""")
                    .Append(Replace(GlobalsPreview.RelationName, """", """"""))
                    .Append("""")
                End If

                ' Trace with wrap takes precedence over plain trace; only one of the two switches
                ' is passed.
                If GlobalsPreview.paramTraceWrap Then
                    .Append(" /TW")
                ElseIf GlobalsPreview.paramTrace Then
                    .Append(" /T")
                End If

                'Pass the path for the log file; will be Nothing if the /P command was not specified on the command line
                If Len(cMELRADEX.cMELRADEXLog.LogFolder) > 0 Then
                    ' The log folder is passed in quotes so paths with spaces stay one argument.
                    .Append(" /P""")
                    .Append(cMELRADEX.cMELRADEXLog.LogFolder)
                    .Append("""")
                End If

                .Append(" /C""")
                .Append(DorleTra.MachineName.LocalMachine.ComputerName)
                .Append("""")

                .Append(" /U""")
                .Append(Environment.UserDomainName & "\" & Environment.UserName)
                .Append("""")

                ' The job id GUID follows the switch directly, without a space or quotes.
                .AppendFormat(" /6{0}", g_JobIdForJob.ToString)

                'Pass parameters to the new process
                .AppendFormat(" /2{0}", GlobalsPreview.FolderId)
                .AppendFormat(" /3{0}", GlobalsPreview.ScheduleId)
                .AppendFormat(" /4{0}", GlobalsPreview.RelationId)

                ' The 32-bit switch is considered only for SQL Server databases, when both the OS
                ' check and the 64-bit check are True, and for a real schedule (ScheduleId not 0).
                ' The schedule's Flags column is then read and the switch added when the 32-bit
                ' bit is set.
                If GlobalsPreview.cAdoNet.IsSqlServer AndAlso cMELRADEX.MELRADEX_IsVista AndAlso GlobalsPreview.ScheduleId <> 0 AndAlso cMELRADEX.Is_x64 Then
                    Dim ret As Object = Nothing
                    GlobalsPreview.cAdoNet.ExecuteCmd("Select Flags from Schedules where ScheduleId=" & GlobalsPreview.ScheduleId, CommandType.Text, 600, Nothing, Nothing, ret, True)
                    If ret IsNot Nothing AndAlso (CInt(ret) And ScheduleFlags.SF_32bitsched) <> 0 Then
                        .Append(" /A ")  'Run this program in 32-bit mode
                    End If
                End If

                'Pass the status connection Parameters
                If Len(g_paramStatusConnection) <> 0 AndAlso Len(g_paramStatusComputer) <> 0 AndAlso Len(g_paramStatusAccessName) <> 0 Then
                    ' Status connection settings are forwarded only when all three values are
                    ' non-empty.
                    .AppendFormat(" /5""{0}"" /8""{1}"" /9""{2}"" ", g_paramStatusConnection, Replace(g_paramStatusComputer, """", """"""), Replace(g_paramStatusAccessName, """", """"""))
                End If
            End With

            ' With UseShellExecute True, the working directory is used to locate the executable,
            ' so the bare file name resolves to the copy in the application folder. ErrorDialog
            ' False keeps the shell from showing its own dialog when the start fails, so the
            ' exception reaches the Catch instead.
            Dim FileSync As New System.Diagnostics.Process()
            FileSync.StartInfo.WorkingDirectory = MELRADEXMsgManager4.AppPath
            FileSync.StartInfo.FileName = "SyncStatusD.exe"
            FileSync.StartInfo.Arguments = RunCmd.ToString
            FileSync.StartInfo.ErrorDialog = False
            FileSync.StartInfo.UseShellExecute = True
            FileSync.StartInfo.Verb = "Open"
            FileSync.Start()

            ' The argument string is logged only after Start has returned.
            cMELRADEX.cMELRADEXLog.InsertMsg("FileSyncArgs=" & RunCmd.ToString & vbCrLf &
                                   "WorkingDirectory=" & FileSync.StartInfo.WorkingDirectory, True, True)
            Me.Close()
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")

        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub StartJobLog()
        ' Opens the job log of the current job for users with administrator rights. The job's exec
        ' id and database connection settings are copied out of the shared status while holding
        ' its lock. A command is then sent to the status server to learn the caller's granted
        ' permissions; any error, returned or thrown, counts as no permissions.
        Dim iReturn As Integer
        Dim JobId As Integer

        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.StartJobLog", -2)

            SyncLock g_LockCurrentStatus
                JobId = g_CurrentStatus.JobStatus.ExecId
                If g_CurrentStatus.DBConnectInfo IsNot Nothing AndAlso
                    JobId <> 0 Then

                    ' These globals are updated only when both a connection info object and a
                    ' nonzero exec id are present; a missing SQLFailServer becomes an empty
                    ' string.
                    With g_CurrentStatus.DBConnectInfo
                        g_JetPath = .JetPath
                        g_SQLDBName = .SQLDBName
                        g_SQLDBServerName = .SQLServerName
                        g_SQLFailServer = If(.SQLFailServer, "")
                    End With
                End If
            End SyncLock
            ' No running job or no connection info means there is no log to open, so the user is
            ' told and nothing is sent.
            If JobId = 0 OrElse g_CurrentStatus.DBConnectInfo Is Nothing Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(5477), Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400) '|  No current job log available.
                Exit Sub
            End If

            Dim cmdRequest As New CommandRequest
            With cmdRequest
                .CommandText = m_OutputCmd.ToString
                .CommandType = CommandRequest.CommandTypes.ServerCommand_OutputFile
                .DBGuid = g_DBGuid
                .FolderId = 0
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = GlobalsPreview.SecurityUserGroups
            End With
            Try
                StatusServer.StatusSendCommand(cmdRequest)

                If cmdRequest.ExData IsNot Nothing Then
                    cmdRequest.PermissionsGranted = 0
                End If
            Catch ex As System.Exception
                cmdRequest.PermissionsGranted = 0
            End Try
            ' The bitwise And gives a nonzero value only when the administrator bit is among the
            ' granted permissions, and VB treats that nonzero value as True.
            If cmdRequest.PermissionsGranted And ZendaTec.CommandRequest.SecurityFlags.SecurityAdministrator Then
                cSyncCommon.ShowJobLog(" /X" & JobId.ToString)
            Else
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(5478), Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400) '|   Access to SureSync job logs is restricted.
            End If

        Catch Expt As MELRADEXException
            'Display error message
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(5479) & MELRADEXException.MELRADEX_ExceptionMessage(Expt), Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)    '|   Error passing command to SyncStatus: 
        Catch Expt As System.Exception
            'Display error message
            PreviewAssertNotify(Expt, MELRADEX_Msg(5479), "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)    '|   Error passing command to SyncStatus: 

        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

#End Region

#Region "Windows Registry"

    Private Sub RegistryValuesGet()
        ' Restores window placement from the per-user Preview registry key, creating the key if it
        ' is missing. The split percentage is clamped: 0 becomes 20, anything above 60 becomes 50
        ' and anything below 10 becomes 10, so 75 gives 50 and 5 gives 10.
        Dim TraceReg As Microsoft.Win32.RegistryKey = Nothing
        Dim SplitXPct As Integer
        Dim TabSelected As Integer
        Dim FormWidth As Double
        Dim iWidth As Integer
        Dim iReturn As Integer

        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.RegistryValuesGet", -2)

            'Get/Create the registry key
            TraceReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Preview", False)
            If TraceReg Is Nothing Then
                TraceReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Preview")
                If TraceReg Is Nothing Then
                    cMELRADEX.MELRADEX_ErrAttach(1010, "Unable to open registry key: " & cMELRADEX.ProductRegBaseKeyWithVer & "\Preview", True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, Nothing, "")
                    cMELRADEX.MELRADEX_ErrRaise()
                End If
            End If

            'Get the Form's vertical split location
            SplitXPct = CInt(TraceReg.GetValue("SplitXPct", 0))
            If SplitXPct = 0 Then
                SplitXPct = 20          'Default to 20%
            ElseIf SplitXPct > 60 Then
                SplitXPct = 50
            ElseIf SplitXPct < 10 Then
                SplitXPct = 10          'Minimum of 10%
            End If

            TabSelected = CInt(TraceReg.GetValue("TabSelected", 0))

            'Verify that the width is valid and likely to be on screen
            Double.TryParse(CStr(TraceReg.GetValue("FormWidth")), FormWidth)
            ' Saved placement is applied only when a saved width above 200 exists. Each TryParse
            ' writes straight into a window property, so a missing or unreadable value sets that
            ' property to 0.
            If FormWidth > 200 Then 'Is this the first time SureSync has been run?
                Double.TryParse(CStr(TraceReg.GetValue("FormLeft")), Me.Left)
                Double.TryParse(CStr(TraceReg.GetValue("FormHeight")), Me.Height)
                Double.TryParse(CStr(TraceReg.GetValue("FormTop")), Me.Top)
                Double.TryParse(CStr(TraceReg.GetValue("FormWidth")), Me.Width)

            End If
            ' Pulls the window back onto a visible screen if the restored position lies off every
            ' current monitor.
            MELRADEXWPFLib.WPFScreen.FitOntoScreen(Me)            'Make sure Form is on screen

            'Run maximized?
            iWidth = CInt(TraceReg.GetValue("FormMax", 0))
            ' Any nonzero FormMax value starts the window maximized.
            If (iWidth <> 0) Then
                Me.WindowState = System.Windows.WindowState.Maximized
            End If

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            ' The key is closed on every path, including after an error.
            If TraceReg IsNot Nothing Then
                TraceReg.Close()
                TraceReg = Nothing
            End If

            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub RegistryValuesSet()
        ' Saves size, position and maximized state to the per-user Preview key. The Double values
        ' are stored as strings, which is why RegistryValuesGet reads them back with CStr and
        ' TryParse.
        Dim TraceReg As Microsoft.Win32.RegistryKey = Nothing
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.RegistryValuesSet", -2)

            'Get/Create the registry key
            TraceReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Preview", True)
            If TraceReg Is Nothing Then
                TraceReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cMELRADEX.ProductRegBaseKeyWithVer & "\Preview")
                If TraceReg Is Nothing Then
                    cMELRADEX.MELRADEX_ErrAttach(1010, "Unable to open registry key: " & cMELRADEX.ProductRegBaseKeyWithVer & "\Preview", True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, Nothing, "")
                    cMELRADEX.MELRADEX_ErrRaise()
                End If
            End If

            If TraceReg IsNot Nothing Then
                'Set the form dimensions on exit
                TraceReg.SetValue("FormWidth", Me.Width)
                TraceReg.SetValue("FormHeight", Me.Height)
                TraceReg.SetValue("FormTop", Me.Top)
                TraceReg.SetValue("FormLeft", Me.Left)

                If Me.WindowState = System.Windows.WindowState.Maximized Then
                    TraceReg.SetValue("FormMax", 1)
                Else
                    TraceReg.SetValue("FormMax", 0)
                End If
            End If

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")

        Finally
            If TraceReg IsNot Nothing Then
                TraceReg.Close()
                TraceReg = Nothing
            End If

            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

#End Region

#Region "Override Routines"

    Private Sub ProcessOverrideRequest(Action As OverrideMethods, AlterAllPaths As Boolean, AskForPaths As Boolean)
        ' Applies one override action to the current selection. Grid files take precedence over
        ' tree folders; the first selected item supplies the relation, node and file ids. The user
        ' is either asked for paths through OverrideForm or the path choice is reset, with all of
        ' the relation's paths chosen when AlterAllPaths is set. Each item is overridden in turn,
        ' stopping at the first failure, and the file list is refreshed on a background task.
        Dim iReturn As Integer
        Dim CurPreviewItem As FilePreviewItem = Nothing
        Dim SelectedPreviewItems As ObservableCollection(Of Object) = Nothing
        Dim SelectedTreeItem As TreeNodeItem = Nothing
        Dim SelectedTreeItems As ObservableCollection(Of Object) = Nothing

        Dim iSelectedRelationId As Integer
        Dim iSelectedNodeId As Integer
        Dim iSelectedFileId As Integer = 0

        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.ProcessOverrideRequest", -2)

            cStatusBarMsg.StatusMsg = MELRADEX_Msg(3570)         '|   Working...please wait

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Action=" & Action.ToString &
                                       ", AlterAllPaths=" & AlterAllPaths.ToString &
                                       ", AskForPaths=" & AskForPaths.ToString, True, True)
            End If

            If FileGrid.SelectedItems.Count > 0 Then
                SelectedPreviewItems = FileGrid.SelectedItems
                CurPreviewItem = CType(SelectedPreviewItems(0), FilePreviewItem)
                iSelectedRelationId = CurPreviewItem.RelationId
                iSelectedNodeId = CurPreviewItem.NodeId
                iSelectedFileId = CurPreviewItem.FileId
            ElseIf NodesTree.SelectedItems.Count > 0 Then
                SelectedTreeItems = NodesTree.SelectedItems
                SelectedTreeItem = CType(SelectedTreeItems(0), TreeNodeItem)
                iSelectedRelationId = SelectedTreeItem.RelationId
                iSelectedNodeId = SelectedTreeItem.NodeId
                iSelectedFileId = 0
            Else
                'Both SelectedPreviewItems and SelectedTreeItems have no rows
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(3571) & MELRADEX_Msg(3572), Me, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                Exit Sub
            End If

            If AskForPaths Then
                Dim OverrideChooser As New OverrideForm With {.Owner = Me}
                OverrideChooser.DataContext = OverrideChooser
                OverrideChooser.Initialize(iSelectedFileId, iSelectedRelationId, Action)

                ' Cancelling the path chooser abandons the whole request before any file or folder
                ' is touched.
                If OverrideChooser.WaitForUser() = False Then
                    Exit Sub
                End If
            Else
                OverrideSourcePathIndex = -1
                OverrideDestRootIndexes.Clear()
                If AlterAllPaths Then
                    ' Counts the loaded root paths of the selected relation and chooses all of
                    ' them; for three paths the list becomes 1, 2, 3, the same 1-based indexes
                    ' used by the Preview rows.
                    Dim Paths = From rp As RootPathsRow In cSyncDBAccess.Tables.RootPaths
                                Where rp.RelationId = iSelectedRelationId
                                Select rp

                    Dim NumPaths As Integer = System.Linq.Enumerable.Count(Paths)

                    For i As Integer = 1 To NumPaths
                        OverrideDestRootIndexes.Add(i)
                    Next
                End If
            End If

            ' The filter fragment is rebuilt so the refresh below uses the current checkbox state.
            BuildFilterSQL()

            If SelectedPreviewItems IsNot Nothing Then
                Dim sRelationId As Integer
                Dim sNodeId As Integer
                For Each CurPreviewItem In SelectedPreviewItems
                    Dim VersionFileId As FileVersion = Nothing
                    If Action = OverrideMethods.ArchiveVersion Then

                        ' For an archive version override, each file's versions are fetched from
                        ' the status server; a file with none is reported and skipped, and the
                        ' loop moves on to the next file.
                        Dim Versions As ObservableCollection(Of FileVersion) = GetFileVersions(CurPreviewItem)
                        If Versions.Count = 0 Then
                            g_WPFThemes.DisplayAlert(String.Format("No version information returned for {0}." & vbCrLf &
                                                                   "Skipping file.", CurPreviewItem.FileName),
                                                     Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner,
                                                     "Select Versions", 400)
                            Continue For
                        ElseIf Versions Is Nothing OrElse Versions.Count = 0 Then
                            Exit Sub
                        End If

                        Dim SelectVersion As New SelectVersionForm(CurPreviewItem.FileName, Versions)
                        SelectVersion.Owner = Me
                        Dim dResult As Boolean? = SelectVersion.ShowDialog
                        ' Negating the dialog result means only an explicit False from ShowDialog
                        ' ends the whole request; True becomes False and Nothing stays Nothing,
                        ' and neither passes the test.
                        dResult = Not dResult
                        If dResult = True Then  'The user is not interested in any file versions
                            Exit Sub
                        End If

                        ' If a version was picked, the file is either skipped or overridden with
                        ' that version; with no version picked, OverrideFile is called with
                        ' Nothing.
                        If SelectVersion.SelectedVersion IsNot Nothing Then
                            If SelectVersion.SkipFile = True Then
                                Continue For
                            Else
                                VersionFileId = SelectVersion.SelectedVersion
                            End If
                        End If
                    End If

                    ' A False result from OverrideFile stops processing the remaining selected
                    ' files.
                    If OverrideFile(Action, CurPreviewItem, VersionFileId, True) = False Then
                        Exit For        'Either the operation was canceled or there was an error
                    End If

                Next
                ' After the loop, CurPreviewItem holds the last file processed, or the one where
                ' the loop stopped, and its relation and node choose the folder to refresh.
                sRelationId = CurPreviewItem.RelationId
                sNodeId = CurPreviewItem.NodeId
                Dim retAction As System.Action = Sub() Me.BuildFileList(sRelationId, sNodeId)
                Task.Factory.StartNew(retAction)

            ElseIf SelectedTreeItems IsNot Nothing Then
                For Each SelectedTreeItem In SelectedTreeItems
                    ' Each selected folder is overridden with the AlterAllPaths setting; a False
                    ' result stops the remaining folders.
                    If OverrideFolder(Action, SelectedTreeItem, AlterAllPaths, False) = False Then
                        Exit For        'Either the operation was canceled or there was an error
                    End If
                Next
                ' One refresh task starts after the loop, for the first selected folder's
                ' relation and node.
                Dim retAction As System.Action = Sub() Me.BuildFileList(iSelectedRelationId, iSelectedNodeId)
                Task.Factory.StartNew(retAction)
            End If


        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            cStatusBarMsg.StatusMsg = MELRADEX_Msg(5442)         'Ready
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Function GetOverriderFileAction(OverrideAction As GlobalsPreview.OverrideMethods) As ZendaTec.FileTaskRequest.ActionRequests
        ' Maps an override choice to the file action it stands for. Undo, Ignore, ArchiveVersion
        ' and any method not listed keep the NoAction default.
        Dim FileAction As ZendaTec.FileTaskRequest.ActionRequests = FileTaskRequest.ActionRequests.FileTask_NoAction
        Select Case OverrideAction
            Case OverrideMethods.Compare
                FileAction = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Compare
            Case OverrideMethods.Copy
                FileAction = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Replace
            Case OverrideMethods.Delete
                FileAction = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Delete
            Case OverrideMethods.Move
                FileAction = ZendaTec.FileTaskRequest.ActionRequests.FileTask_Move
            Case OverrideMethods.UndoOverride

            Case OverrideMethods.IgnoreOverride

            Case OverrideMethods.ArchiveVersion

        End Select
        Return FileAction
    End Function

#End Region

#Region "File Grid and Icons"

    Private Function GetFileActionIconString(InpFileAction As Integer) As String
        ' Returns the style key for a file action's icon. Only Alter, the three archive actions,
        ' Replace, Move, Add and Delete get a style; Move shares the Replace icon, and the other
        ' listed actions give an empty string. An action not listed throws, is reported, and an
        ' empty string is returned.
        Dim iReturn As Integer
        Dim sReturnStr As String = ""

        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.GetFileActionIconString", -2)

            Select Case CType(InpFileAction, FileTaskRequest.ActionRequests)

                Case FileTaskRequest.ActionRequests.FileTask_NoAction        'No file activity to be done
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Alter
                    sReturnStr = "StyleActionAlterIcon"

                Case FileTaskRequest.ActionRequests.FileTask_ArchiveAdd      'Add an Archive Version
                    sReturnStr = "StyleActionArchiveAddIcon"

                Case FileTaskRequest.ActionRequests.FileTask_ArchiveAlter      'Alter an Archive Version
                    sReturnStr = "StyleActionArchiveAlterIcon"

                Case FileTaskRequest.ActionRequests.FileTask_ArchiveDelete     'Delete an Archive Version
                    sReturnStr = "StyleActionArchiveDeleteIcon"

                Case FileTaskRequest.ActionRequests.FileTask_ArchiveInUseDelete
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_ArchiveInUseRename
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Compare    'Compare files if set
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Conflict      'Table error, conflict or Semaphore error
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Replace      'Replace this file 
                    sReturnStr = "StyleActionReplaceIcon"

                Case FileTaskRequest.ActionRequests.FileTask_CreateShadowReplace
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Add        'Add this file
                    sReturnStr = "StyleActionAddIcon"

                Case FileTaskRequest.ActionRequests.FileTask_Delete        'Delete this file
                    sReturnStr = "StyleActionDeleteIcon"

                Case FileTaskRequest.ActionRequests.FileTask_DeletePrevious     'For No Action with Undelete
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_InUse_Delete         'in Use; Delete it later. 
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_InUse_Replace      'File is In-Use; Replace this file later
                    sReturnStr = ""

                Case CType(30, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(12, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(21, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(22, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Move        'Move this file
                    sReturnStr = "StyleActionReplaceIcon"

                Case CType(13, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(32, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(37, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(34, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(16, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case FileTaskRequest.ActionRequests.FileTask_Node_Check
                    sReturnStr = ""

                Case CType(38, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(20, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(31, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(18, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(33, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case CType(17, FileTaskRequest.ActionRequests)
                    sReturnStr = ""

                Case Else
                    Throw New ApplicationException("Unexpected FileAction received. ")
            End Select
        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

        Return sReturnStr
    End Function

#End Region

    Private Sub BuildFilterSQL()
        ' Turns the filter checkboxes into the SQL fragment stored in m_SQLFileFilter and copies
        ' the folder checkbox into m_DisplayFolders. Adds, Deletes, Alters and No Action add their
        ' action values to an IN list; Adds, Replaces and Source also contribute their own
        ' conditions; every part is joined with OR inside one " AND (...)". With no box checked,
        ' the fragment is empty and all actions are shown.
        Dim iReturn As Integer
        Dim ActionString As New System.Text.StringBuilder(128)
        Dim AddFilter As String = ""
        Dim ReplaceFilter As String = ""
        Dim SourceFilter As String = ""

        Dim FilterBuilt As Boolean = False
        Dim CloseFilter As Boolean = False

        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.BuildFilterSQL", -2)
            ' The sentinel date is formatted by the database helper so the comparisons below match
            ' how DestCreateDate is stored for the current database type.
            Dim OneMinuteAfterEpoch As String = GlobalsPreview.cAdoNet.SQLDateTime(#1/1/1900#, False)

            m_DisplayFolders = CBool(chkDisplayFolders.IsChecked)


            If chkDisplayAdds.IsChecked Then 'The Add file action
                FilterBuilt = True
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_Add)
                ActionString.Append(",")
                ' Adds are picked out by a destination create date equal to the sentinel, which
                ' separates them from the Replace condition below, where the same date must
                ' differ.
                AddFilter = "(DestCreateDate=" & OneMinuteAfterEpoch & " AND (FileAction=1 OR FileAction=6))"
            End If
            If chkDisplayReplaces.IsChecked Then 'The Replace file action
                FilterBuilt = True
                ReplaceFilter = "(FileAction=1 AND DestCreateDate <> " & OneMinuteAfterEpoch & ")"
            End If
            If chkDisplayDeletes.IsChecked Then  'The delete file actions
                FilterBuilt = True
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_Delete)
                ActionString.Append(",")
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_ArchiveDelete)
                ActionString.Append(",")
            End If
            If chkDisplayAlters.IsChecked Then  'The alter file action
                FilterBuilt = True
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_Alter)
                ActionString.Append(",")
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_ArchiveAlter)
                ActionString.Append(",")
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_Node_Check)
                ActionString.Append(",")
            End If
            If chkDisplaySource.IsChecked Then  'The source information
                FilterBuilt = True
                SourceFilter = "(SourceRootIdx > 0 AND FileAction <> 0)"
            End If
            If chkDisplayNoAction.IsChecked Then 'The no action items
                FilterBuilt = True
                ActionString.Append(FileTaskRequest.ActionRequests.FileTask_NoAction)
                ActionString.Append(",")
            End If

            m_SQLFileFilter = ""
            If FilterBuilt Then 'Build the SQL clause for the filters
                m_SQLFileFilter = " AND ("

                ' The trailing comma is removed before the list is wrapped. Whenever the list
                ' exists, rows whose FileAction differs from OrigFileAction are also included, so
                ' rows whose action was changed stay visible. For example, Deletes and Source
                ' checked give " AND ((FileAction In (Delete, ArchiveDelete) OR (FileAction <>
                ' OrigFileAction)) OR (SourceRootIdx > 0 AND FileAction <> 0))".
                If ActionString.Length > 0 Then
                    ActionString.Remove(ActionString.Length - 1, 1)
                    m_SQLFileFilter &= "(FileAction In (" & ActionString.ToString & ") OR (FileAction <> OrigFileAction))"
                    CloseFilter = True
                End If

                If AddFilter.Length > 0 Then
                    ' CloseFilter records that a part has already been written, so " OR " goes
                    ' only between parts and never before the first.
                    If CloseFilter Then m_SQLFileFilter &= " OR "
                    m_SQLFileFilter &= AddFilter
                    CloseFilter = True
                End If
                If ReplaceFilter.Length > 0 Then
                    If CloseFilter Then m_SQLFileFilter &= " OR "
                    m_SQLFileFilter &= ReplaceFilter
                    CloseFilter = True
                End If
                If SourceFilter.Length > 0 Then
                    If CloseFilter Then m_SQLFileFilter &= " OR "
                    m_SQLFileFilter &= SourceFilter
                    CloseFilter = True
                End If

                m_SQLFileFilter &= ")"
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Filter SQL = " & m_SQLFileFilter, True, True)


            End If
        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            ActionString = Nothing

            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    'Opens the help system at the specified location.
    Private Sub HelpRequested(ByVal ContentId As String)

        Dim iReturn As Integer
        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.HelpRequested", -2)

            ' Uses the Windows Forms help viewer with the topic-id navigator and no parent
            ' control.
            System.Windows.Forms.Help.ShowHelp(Nothing, cSyncCommon.HelpNamespace,
               System.Windows.Forms.HelpNavigator.TopicId, ContentId)
        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try


    End Sub

    Private Sub RunJobNowCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Runs the job from the preview; all checks and the window close happen inside
        ' SendRunFromPreview.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.RunJobNowCommand_Executed", -2)
            SendRunFromPreview()
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub RunJobNowCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Running needs the preview to be ready and no cancel under way; SendCancelJob sets the
        ' cancelling flag before it sends.
        e.CanExecute = PreviewIsReady AndAlso g_CancellingPreview = False
    End Sub

    Private Sub CancelJobCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.CancelJobCommand_Executed", -2)

            ' The busy indicator is shown before SendCancelJob, which blocks on the server call on
            ' this thread; SendCancelJob turns it off again in its Finally.
            Me.cStatusBarMsg.BusyIndicatorMessage = MELRADEX_Msg(6454)  'Please wait while Preview cancels running the job
            Me.SetBusyIndicator(True, False)
            SendCancelJob()
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub CancelJobCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Cancel stays available until a cancel has been sent.
        e.CanExecute = g_CancellingPreview = False
    End Sub

    Private Sub OverrideCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideCommand_Executed", -2)
            ' Only switches the Help topic; the actual override actions have their own commands.
            m_HelpTopicId = "84"
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    ''' <summary>
    ''' Shared pattern for every override command: the "grid" parameter means the command came from
    ''' the file grid and needs at least one selected file; any other parameter needs a selected
    ''' tree folder. Nothing is enabled until PreviewIsReady.
    ''' </summary>
    Private Sub OverrideCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub FilterItemsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.FilterItemsCommand_Executed", -2)
            ' With the drop-down open, F1 gets the filter topic; otherwise the change flag is
            ' cleared.
            If btnFilterItemsDropDown.IsOpen Then
                m_HelpTopicId = "83"
            Else
                m_FilterItemsChanged = False
            End If
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub FilterItemsCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Filter changes are blocked while a list is being built; BusyIndicator is Nothing before
        ' InitializeComponent has run, and the command is then disabled.
        e.CanExecute = False
        If BusyIndicator Is Nothing = False Then
            e.CanExecute = BusyIndicator.IsBusy = False
        End If
    End Sub

    Private Sub FilterPathsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.FilterPathsCommand_Executed", -2)
            If btnFilterPathsDropDown.IsOpen Then
                m_HelpTopicId = "83"
            End If
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub FilterPathsCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If BusyIndicator Is Nothing = False Then
            e.CanExecute = BusyIndicator.IsBusy = False
        End If
    End Sub

    Private Sub JobLogCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The job log command is always enabled; StartJobLog itself checks for a job and for
        ' permission.
        StartJobLog()
    End Sub

    Private Sub JobLogCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub OverrideCopyCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideCopyCommand_Executed", -2)
            ' The drop-down is allowed to close before the path chooser dialog opens, then the
            ' copy override runs with the user choosing the paths.
            btnOverrideDropDown.KeepOpen = False
            ProcessOverrideRequest(OverrideMethods.Copy, False, True)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideCopyCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub OverrideMoveCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideMoveCommand_Executed", -2)
            ' Move override with the user choosing the paths in OverrideForm.
            ProcessOverrideRequest(OverrideMethods.Move, False, True)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideMoveCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub OverrideSkipAllCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.btnOverrideSkipAll_Click", -2)
            ' Skip on all of the relation's paths without asking the user.
            ProcessOverrideRequest(OverrideMethods.Skip, True, False)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideSkipAllCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub OverrideSkipSomeCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideSkipSomeCommand_Executed", -2)
            ' Skip on paths the user picks in OverrideForm.
            ProcessOverrideRequest(OverrideMethods.Skip, False, True)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideSkipSomeCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub OverrideDeleteAllCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideDeleteAllCommand_Executed", -2)
            ' Delete on all of the relation's paths without asking the user.
            ProcessOverrideRequest(OverrideMethods.Delete, True, False)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideDeleteAllCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub OverrideDeleteSomeCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideDeleteSomeCommand_Executed", -2)
            ' Delete on paths the user picks in OverrideForm.
            ProcessOverrideRequest(OverrideMethods.Delete, False, True)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideDeleteSomeCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub OverrideUndoCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.OverrideUndoCommand_Executed", -2)
            ' Undo runs without asking for paths and without AlterAllPaths, so the source index is
            ' reset to -1 and the destination list is left empty.
            ProcessOverrideRequest(OverrideMethods.UndoOverride, False, False)
        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private Sub OverrideUndoCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If PreviewIsReady Then
            If e.Parameter IsNot Nothing AndAlso
                TypeOf e.Parameter Is String AndAlso
                CType(e.Parameter, String) = "grid" Then
                e.CanExecute = FileGrid.SelectedItems IsNot Nothing AndAlso FileGrid.SelectedItems.Count <> 0
            Else
                e.CanExecute = NodesTree.SelectedItems IsNot Nothing AndAlso NodesTree.SelectedItems.Count <> 0
            End If
        End If
    End Sub

    Private Sub SendBrowseCommand(FolderToBrowse As TreeNodeItem)
        ' Runs on a background task started by BrowseFolderCommand_Executed. The browse request is
        ' sent repeatedly while the reply carries the MoreData flag; each reply is processed on
        ' the UI thread through a synchronous Invoke, so batches are handled in order before the
        ' next send. A server error is logged, shown and ends the loop. Finally turns off the busy
        ' indicator that the command turned on.
        Dim iReturn As Integer

        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SendBrowseCommand", -2)

            Dim BrowseCommand As New ZendaTec.CommandRequest
            With BrowseCommand
                .CommandType = CommandRequest.CommandTypes.ServerCommand_PreviewBrowseFolder
                .ProgramType = MELRADEXProgramIds.PreviewForm
                .PermissionsGranted = 0
                .RequestorGroups = GlobalsPreview.SecurityUserGroups
                .DBGuid = New Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(False))
                .JobId = g_JobIdForJob
                .RelationId = FolderToBrowse.RelationId
                .ScheduleId = GlobalsPreview.ScheduleId
                .NodeId = FolderToBrowse.NodeId
                .FileName = FolderToBrowse.SubFolderPath
            End With

            Dim moreData As Boolean = True
            Do
                'Send the Event to status server and tell it to create a receipt with the command bits set
                GlobalsPreview.ServiceSet.LocalServiceItem.StatusSendCommand(BrowseCommand)

                If BrowseCommand.ExData IsNot Nothing Then
                    'Display error message
                    Dim Ex As MELRADEXException = BrowseCommand.ExData.CreateMELRADEXException(cMELRADEX)
                    Ex.AddMessagePrefix(MELRADEX_Msg(5480)) ' Error returned by status server:
                    cMELRADEX.MELRADEX_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(Ex), System.Diagnostics.EventLogEntryType.Warning, 0)
                    g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(5481) & "{0}", Ex.ToString), Nothing, Nothing,
                                   System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Sub
                Else
                    If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
                        ProcessReturnedBrowseInfo(BrowseCommand)
                    Else
                        Me.Dispatcher.Invoke(DispatcherPriority.Normal, Sub() ProcessReturnedBrowseInfo(BrowseCommand))
                    End If
                End If

                ' The same request object is sent again, and only the MoreData bit of the latest
                ' reply decides whether another batch is fetched.
                moreData = (BrowseCommand.Flags And CommandRequest.CommandFlags.MoreData) <> 0
            Loop While moreData = True
        Catch Expt As Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            'Turn off the busy indicator
            SetBusyIndicator(False, False)
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Function GetFileVersions(SelectedPreviewItem As FilePreviewItem) As ObservableCollection(Of ZendaTec.FileVersion)
        ' Collects every archive version of one file from the status server, appending each batch
        ' until a reply arrives without the MoreData flag. The file name sent is the item's
        ' SubFolder and FileName joined as they are. On a server error the alert is shown and Exit
        ' Try returns whatever versions were collected so far, possibly none.
        Dim Versions As New ObservableCollection(Of ZendaTec.FileVersion)
        Dim iReturn As Integer
        Try
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.GetFileVersions", -2)

            Dim CmdRequest As New CommandRequest
            With CmdRequest
                .CommandType = CommandRequest.CommandTypes.ServerCommand_GetFileVersions
                .ProgramType = MELRADEXProgramIds.PreviewForm
                .PermissionsGranted = ZendaTec.CommandRequest.SecurityFlags.SecurityCreate
                .RequestorGroups = GlobalsPreview.SecurityUserGroups
                .DBGuid = New Guid(GlobalsPreview.cSyncCommon.GetDatabaseGUID(False))
                .JobId = g_JobIdForJob
                .RelationId = SelectedPreviewItem.RelationId
                .NodeId = SelectedPreviewItem.NodeId
                .FileName = SelectedPreviewItem.SubFolder & SelectedPreviewItem.FileName
            End With

            Dim moreData As Boolean = True
            Do
                'Send the Event to status server and tell it to create a receipt with the command bits set
                GlobalsPreview.ServiceSet.LocalServiceItem.StatusSendCommand(CmdRequest)

                If CmdRequest.ExData IsNot Nothing Then
                    'Display error message
                    Dim Ex As MELRADEXException = CmdRequest.ExData.CreateMELRADEXException(cMELRADEX)
                    Ex.AddMessagePrefix(MELRADEX_Msg(5480)) ' Error returned by status server:
                    cMELRADEX.MELRADEX_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(Ex), System.Diagnostics.EventLogEntryType.Warning, 0)
                    g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(5482) & "{0}", Ex.ToString), Nothing, Nothing,
                                   System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                    Exit Try
                End If

                If CmdRequest.FileVerisons IsNot Nothing Then
                    For Each v As FileVersion In CmdRequest.FileVerisons
                        Versions.Add(v)
                    Next
                End If

                moreData = (CmdRequest.Flags And CommandRequest.CommandFlags.MoreData) <> 0
            Loop While moreData

        Catch Expt As System.Exception
            PreviewAssertNotify(Expt, "", "", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
        Return Versions
    End Function

#Region "INotifyPropertyChanged Members"


    '-------------------------------------------------------------------------------------------------
    'Summary:
    'Implements the INotifyPropertyChanged interface
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

    Private Sub TreeViewContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        ' Only show the context menu if it was invoked over a TreeViewItem
        Try
            ' The menu opens only over a tree item and selects it, so commands that read the tree
            ' selection act on the clicked folder; anywhere else the menu is closed again.
            Dim c As RadContextMenu = CType(sender, RadContextMenu)
            Dim NodeItem As RadTreeViewItem = c.GetClickedElement(Of RadTreeViewItem)()

            If NodeItem IsNot Nothing Then
                NodeItem.IsSelected = True
            Else
                c.IsOpen = False
            End If
        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        End Try

    End Sub

    Private Sub BrowseFolderCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim FolderToBrowse As TreeNodeItem

        Try
            ' Browsing needs a selected folder; with none, the busy indicator is never turned on.
            If NodesTree.SelectedItem Is Nothing Then Exit Sub

            FolderToBrowse = CType(NodesTree.SelectedItem, TreeNodeItem)

            SetBusyIndicator(True, False)

            ' The busy indicator is set on the UI thread before the task starts, and
            ' SendBrowseCommand clears it when it finishes or fails.
            Task.Factory.StartNew(Sub() SendBrowseCommand(FolderToBrowse))
        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        End Try

    End Sub

    Private Sub SelectArchiveVersionCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Choosing an archive version is offered only while a restore or archive run is flagged.
        e.CanExecute = RunningRestore Or RunningArchive
    End Sub

    Private Sub SelectArchiveVersionCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.SelectArchiveVersionCommand_Executed", -2)

            ProcessOverrideRequest(OverrideMethods.ArchiveVersion, False, False)

        Catch Expt As System.Exception
            'Display error message
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try
    End Sub

    Private m_RunningArchive As Boolean
    ''' <summary>
    ''' Raises PropertyChanged on every assignment, even when the value is unchanged.
    ''' </summary>
    Public Property RunningArchive As Boolean
        Get
            Return m_RunningArchive
        End Get
        Set(value As Boolean)
            m_RunningArchive = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunningArchive"))
        End Set
    End Property

    Private m_RunningRestore As Boolean = False
    ''' <summary>
    ''' Unlike RunningArchive, raises PropertyChanged only when the value really changes.
    ''' </summary>
    Public Property RunningRestore As Boolean
        Get
            Return m_RunningRestore
        End Get
        Set(value As Boolean)
            If m_RunningRestore <> value Then
                m_RunningRestore = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunningRestore"))
            End If
        End Set
    End Property

    Private Sub ExpandAllGridItems_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Expands the path details under every file row; enabled only while the grid has items.
        FileGrid.ExpandAllHierarchyItems()
    End Sub

    Private Sub ExpandAllGridItems_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If FileGrid Is Nothing = False Then
            e.CanExecute = FileGrid.HasItems
        End If
    End Sub

    Private Sub CollapseAllGridItems_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Collapses all path details rows again; enabled only while the grid has items.
        FileGrid.CollapseAllHierarchyItems()
    End Sub

    Private Sub CollapseAllGridItems_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If FileGrid Is Nothing = False Then
            e.CanExecute = FileGrid.HasItems
        End If
    End Sub

    Private Sub btnFilterItemsDropDown_Closed(sender As Object, e As RoutedEventArgs)
        ' When the filter drop-down closes, the shared Preview table is emptied. The list is
        ' rebuilt on a background task only if a folder has been selected and a filter checkbox
        ' changed since the flag was last cleared.
        Dim iReturn As Integer

        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.btnFilterItemsDropDown_Closed", -2)

            If Not (cSyncDBAccess.Tables.Preview Is Nothing) Then
                cSyncDBAccess.Tables.Preview.Clear()
            End If

            If SelectedFolder IsNot Nothing AndAlso m_FilterItemsChanged Then
                BuildFilterSQL()

                ' The ids are copied first so the task uses the folder selected at close time even
                ' if the selection changes before it runs.
                Dim RelationId As Integer = SelectedFolder.RelationId
                Dim NodeId As Integer = SelectedFolder.NodeId
                Dim targetAction As System.Action = Sub() Me.BuildFileList(RelationId, NodeId)
                Task.Factory.StartNew(targetAction)
            End If

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub chkFilterItems_Checked(sender As Object, e As RoutedEventArgs)
        ' Any filter checkbox toggle marks the filters as changed for the drop-down's Closed
        ' handler.
        m_FilterItemsChanged = True
    End Sub

    Private Sub gridPathDetails_SelectionChanged(sender As Object, e As SelectionChangeEventArgs)
        ' A selection inside a nested path details grid clears the outer grid's selection and
        ' selects only the parent file row, so grid override commands act on the file whose path
        ' was clicked.
        Dim iReturn As Integer


        Try
            'Initialize trace routine
            iReturn = cMELRADEX.MELRADEX_RoutinePush("PreviewForm.gridPathDetails_SelectionChanged", -2)

            Dim grdView As RadGridView = CType(e.Source, RadGridView)
            Dim gr As GridViewRowItem = grdView.ParentRow
            gr.GridViewDataControl.SelectedItems.Clear()
            gr.IsSelected = True

        Catch Expt As System.Exception
            g_WPFThemes.DebugNotify(Expt, Me, "", "")
        Finally
            'Terminate trace routine
            cMELRADEX.MELRADEX_RoutinePop(iReturn)
        End Try

    End Sub

    Private Sub gridPathDetails_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub GridViewContextMenu_Opening(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        ' A right-click on a row selects that row if needed, so commands reading
        ' FileGrid.SelectedItems include it. Outside any row, the event is marked handled.
        Dim row As GridViewRow
        Try
            Dim OpeningMenu As RadContextMenu = CType(sender, RadContextMenu)
            row = OpeningMenu.GetClickedElement(Of GridViewRow)()
            If row Is Nothing Then
                e.Handled = True
                Exit Sub
            End If
            If Not row.IsSelected Then
                row.IsSelected = True
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub
    Private Sub TreeContextMenu_Opening(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        ' Same rule for the tree: the clicked item becomes selected so folder commands act on it,
        ' and the event is marked handled when no item was clicked.
        Dim RadTvwItem As RadTreeViewItem = Nothing
        Try
            Dim OpeningMenu As RadContextMenu = CType(sender, RadContextMenu)
            RadTvwItem = OpeningMenu.GetClickedElement(Of RadTreeViewItem)()
            If RadTvwItem Is Nothing Then
                e.Handled = True
                Exit Sub
            End If
            If Not RadTvwItem.IsSelected Then
                RadTvwItem.IsSelected = True
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

    End Sub

End Class
