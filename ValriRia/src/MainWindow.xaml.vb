''' <summary> The list of the agents of the agent configuration, with Add Server and Save </summary>
Partial Public Class MainWindow

    Const ModuleName = "MainWindow"

    ''' <summary>
    ''' Bound to lstAgents as ItemsSource and handed to ServerAddForm.AddNewServer, which adds the
    ''' new item itself. Because the collection is observable, the list shows that addition without
    ''' rebinding.
    ''' </summary>
    Private m_Servers As New ObjectModel.ObservableCollection(Of AgentServiceItem)

    ''' <summary> Reads the agent configuration and lists its agents </summary>
    Public Sub New()
        ' cMELRADEX is created first because the theme object and the library object both take it,
        ' and every handler pushes and pops routines on it.
        cMELRADEX = New DorleTra.MELRADEXCommon("SureSync", DorleTra.MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion,
                                                MELRADEX_AssemblyFileVersion, True, DorleTra.MELRADEXCommon.MELRADEXProgramIds.Unassigned)
        g_WPFThemes = New MELRADEXWPFThemeLib.WPFTheme(cMELRADEX, Application.Current, "")
        g_MainWindow = Me
        g_clsValriRia = New ValriRiaLib.ValriRia(cMELRADEX)
        InitializeComponent()
        ' One list item per ServiceConfig, in the order ServiceConfigList yields them.
        For Each Config As ValriRiaLib.ServiceConfig In ValriRiaLib.ServiceConfig.ServiceConfigList
            m_Servers.Add(New AgentServiceItem(Config))
        Next
        lstAgents.ItemsSource = m_Servers
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Run on Loaded as well as after Add and Save, so Save starts disabled when no
        ' configuration has pending changes.
        g_WPFThemes.SetWindowToTheme(Me)
        SetButtonStates()
    End Sub

    ''' <summary> Save is enabled while the agent configuration has changes not yet written </summary>
    Public Sub SetButtonStates()
        ' Any is False on an empty collection, so with no agents listed Save stays disabled.
        btnSave.IsEnabled = m_Servers.Any(Function(s) s.ServiceConfig.DBConfig.HasChanges)
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        Dim msgID As Integer
        Try
            msgID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnAdd_Click")
            Dim NewServer As AgentServiceItem = New ServerAddForm With {.Owner = Me}.AddNewServer(m_Servers)
            If NewServer IsNot Nothing Then lstAgents.SelectedItem = NewServer
            SetButtonStates()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Pop runs in Finally, so the push is matched even when the dialog or reading its
            ' result throws.
            cMELRADEX.MELRADEX_RoutinePop(msgID)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Dim msgID As Integer
        Try
            msgID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnSave_Click")
            ' If the write throws, SetButtonStates is skipped and the exception goes to
            ' DebugNotify, so Save keeps its earlier enabled state.
            ValriRiaLib.ServiceConfig.WriteXMLDatabase()
            SetButtonStates()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(msgID)
        End Try
    End Sub

End Class
