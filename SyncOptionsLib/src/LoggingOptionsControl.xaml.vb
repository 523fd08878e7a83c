' Provides a WPF control for logging options. The constructor fills two lists of severity levels
' with display texts from the message table and puts the product name into the recording-level
' caption. On first load, the control applies the theme and hands both lists to the XAML
' collection view sources. One button lets the user choose a UI trace folder. Another clears the
' four trace check boxes and removes a fixed set of flag bits from every schedule row in the
' database.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports MELRADEXDBLib4
Imports DorleTra
Imports SyncDBLib
Imports SyncCommonLib
Imports System.Collections.ObjectModel
Imports Telerik.Windows.Controls

Public Class LoggingOptionsControl
    ''' <summary>
    ''' Serves as the prefix of the routine names given to MELRADEX_RoutinePush.
    ''' </summary>
    Private Const ModuleName As String = "LoggingOptionsControl"
    ''' <summary>
    ''' Loaded can fire more than once, for example when the control is re-parented, so this flag
    ''' limits theming and source binding to the first time.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False
    Private Sub LoggingOptionsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelTraces, Nothing, Nothing, Nothing, True, True, False)

            ' The collections were filled in the constructor, which runs before Loaded, so the
            ' views see complete lists.
            CType(Me.Resources("ReportingLevelCollection"), System.Windows.Data.CollectionViewSource).Source = m_JobLogDetailCollection
            CType(Me.Resources("WindowsLogLevelCollection"), System.Windows.Data.CollectionViewSource).Source = m_EventLogDetailCollection

            m_ControlLoaded = True
        End If
    End Sub
    ''' <summary>
    ''' Pairs a numeric severity with its display text, and serves as the item type for both level
    ''' lists.
    ''' </summary>
    Public Class EventSeverityItem
        Public Property EventSeverity As Integer
        Public Property DisplayName As String
    End Class
    ''' <summary>
    ''' Insertion order in the constructor is display order, highest severity first.
    ''' </summary>
    Protected m_JobLogDetailCollection As New ObservableCollection(Of EventSeverityItem)
    Protected m_EventLogDetailCollection As New ObservableCollection(Of EventSeverityItem)
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The job log list gets four levels (30, 20, 10, 6). The event log list gets six levels
        ' (100 down to 20), sharing message texts 856 and 861 for 30 and 20.
        Dim i As New EventSeverityItem
        i.EventSeverity = 30
        i.DisplayName = MELRADEX_Msg(856)
        m_JobLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.EventSeverity = 20
        i.DisplayName = MELRADEX_Msg(861)
        m_JobLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.EventSeverity = 10
        i.DisplayName = MELRADEX_Msg(862)
        m_JobLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.EventSeverity = 6
        i.DisplayName = MELRADEX_Msg(870)
        m_JobLogDetailCollection.Add(i)

        i = New EventSeverityItem
        i.DisplayName = MELRADEX_Msg(872)
        i.EventSeverity = 100
        m_EventLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.DisplayName = MELRADEX_Msg(852)
        i.EventSeverity = 90
        m_EventLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.DisplayName = MELRADEX_Msg(853)
        i.EventSeverity = 70
        m_EventLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.DisplayName = MELRADEX_Msg(854)
        i.EventSeverity = 50
        m_EventLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.DisplayName = MELRADEX_Msg(856)
        i.EventSeverity = 30
        m_EventLogDetailCollection.Add(i)
        i = New EventSeverityItem
        i.DisplayName = MELRADEX_Msg(861)
        i.EventSeverity = 20
        m_EventLogDetailCollection.Add(i)


        ' Treats the XAML text as a composite format string and fills its placeholder with the
        ' product name. This must follow InitializeComponent and run only once, because the
        ' template is overwritten.
        txtRecordingLevel.Text = String.Format(txtRecordingLevel.Text, cMELRADEX.ProductName)
    End Sub
    Private Sub BrowseUI_Click(sender As Object, e As RoutedEventArgs)
        Dim nPop As Integer
        Try
            ' Whatever Push returns is handed to Pop in the Finally, so the pair balances even
            ' when an exception is raised.
            nPop = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".BrowseUI_Click", -2)
            Dim FolderBrowse As New System.Windows.Forms.FolderBrowserDialog()
            FolderBrowse.RootFolder = Environment.SpecialFolder.MyComputer
            FolderBrowse.SelectedPath = txtUITraceFolder.Text
            FolderBrowse.ShowNewFolderButton = True
            FolderBrowse.Description = MELRADEX_Msg(3759)
            ' The dialog result is not checked. On cancel, SelectedPath still holds the preset
            ' text, so that value is written back.
            FolderBrowse.ShowDialog()

            If Len(Trim(FolderBrowse.SelectedPath)) > 0 Then
                ' Focus moves into the box and back out to the button around the assignment, so
                ' the box receives a LostFocus after its text changes.
                txtUITraceFolder.Focus()
                txtUITraceFolder.Text = cMELRADEX.MELRADEX_BackslashAtEnd(Trim(FolderBrowse.SelectedPath), "\")
                cmdUIBrowse.Focus()
            End If
            FolderBrowse.Dispose()
            FolderBrowse = Nothing
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nPop)
        End Try
    End Sub
    Private Sub Reset_Click(sender As Object, e As RoutedEventArgs)
        Dim nPop As Integer
        Try
            nPop = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Reset_Click", -2)
            Dim objSyncDBAccess As SyncDBAccess = cSyncCommon.cSyncDBAccess

            chkTraceJobs.IsChecked = False
            chkTraceScheduler.IsChecked = False
            chkTraceUserInterface.IsChecked = False
            chkTraceWrap.IsChecked = False
            Dim tblSchedules As New DBTables.SchedulesDataTable
            objSyncDBAccess.DataAdapterInit(tblSchedules, True, False, "")
            ' Free sits in this Finally, so it runs even if Fill or Update throws, while the
            ' exception still reaches the outer Catch.
            Try
                objSyncDBAccess.DataAdapterFill(tblSchedules, False, 0)
                Dim nChecked As Integer

                For Each RowModify As DBTables.SchedulesRow In tblSchedules.Rows
                    With RowModify
                        ' The expression -1 - 18304 equals Not 18304 in two's complement, so the
                        ' And clears exactly those bits and keeps the rest. A row sharing no bit
                        ' with 18304 is left untouched and stays unmodified for the update.
                        If (.Flags And 18304) <> 0 Then
                            .Flags = .Flags And (-1 - 18304)
                            nChecked = nChecked + 1
                        End If
                    End With
                Next
                objSyncDBAccess.DataAdapterUpdate(tblSchedules)
            Finally
                objSyncDBAccess.DataAdapterFree(tblSchedules)
            End Try
            tblSchedules.Dispose()
            tblSchedules = Nothing
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nPop)
        End Try


    End Sub
End Class
