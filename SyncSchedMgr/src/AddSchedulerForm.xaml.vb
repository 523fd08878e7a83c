''' <summary>Lists the servers of the server set that have no scheduler; Add marks the ones selected as
''' having one, saves that, and closes with True.</summary>
Public Class AddSchedulerForm
    Public Sub New()
        InitializeComponent()
        listServers.ItemsSource = ServerSet.Servers.Where(Function(s) Not s.HasScheduler).ToList
    End Sub

    Private Sub AddSchedulerForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
    End Sub

    Private Sub Add_Click(sender As Object, e As RoutedEventArgs)
        If listServers.SelectedItems.Count = 0 Then Return
        SchedulersAdd(listServers.SelectedItems)
        DialogResult = True
    End Sub
End Class
