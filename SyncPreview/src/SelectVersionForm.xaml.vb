Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports ZendaTec
Imports System.Windows
Imports Microsoft.VisualBasic
Imports MELRADEXWPFLib

''' <summary>
''' Interaction logic for SelectVersionForm.xaml
''' </summary>
Partial Public Class SelectVersionForm
    ''' <summary>
    ''' Backing field for SkipFile.
    ''' </summary>
    Dim _SkipFile As Boolean
    Public Sub New(FileName As String, Versions As ObservableCollection(Of FileVersion))

        ' This call is required by the designer.
        InitializeComponent()
        txtFileName.Text = String.Format(MELRADEX_Msg(5459), FileName)

        ' Add any initialization after the InitializeComponent() call.
        VersionGrid.ItemsSource = Versions
        ' Starts False so that only the Skip button reports a skipped file.
        SkipFile = False
    End Sub

    ''' <summary>
    ''' The file version selected in the grid, or Nothing if none is selected.
    ''' </summary>
    Public ReadOnly Property SelectedVersion As FileVersion
        Get
            Dim sel As FileVersion = Nothing
            If VersionGrid.SelectedItem IsNot Nothing Then
                sel = DirectCast(VersionGrid.SelectedItem, FileVersion)
            End If
            Return sel
        End Get
    End Property
    ''' <summary>
    ''' if user hits the skip file button then this will be set to true.
    ''' </summary>
    Public Property SkipFile As Boolean
        Get
            Return _SkipFile
        End Get
        Set(value As Boolean)
            _SkipFile = value
        End Set
    End Property

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Select_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
    ''' <summary>
    ''' SkipFile is set before DialogResult because setting DialogResult closes the modal window.
    ''' Select and Skip both return True from ShowDialog, so callers must read SkipFile to tell them
    ''' apart.
    ''' </summary>
    Private Sub Skip_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SkipFile = True
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Bound to the Help command in the XAML. Failures are reported, not rethrown.
    ''' </summary>
    Private Sub Help_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Forms.Help.ShowHelp(Nothing, cSyncCommon.HelpNamespace, Forms.HelpNavigator.TopicId, "0")
        Catch ex As Exception
            PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SelectVersionForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetRadGridviewTheme(VersionGrid)
        WPFScreen.FitOntoScreen(Me)
    End Sub
End Class
