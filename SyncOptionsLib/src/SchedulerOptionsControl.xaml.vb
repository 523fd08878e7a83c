' Sets up the scheduler options view the first time it loads: it fills the missed-job list box
' with three choices, each pairing a localized label with a JobMissedOptions value, and applies
' the WPF theme to the control and its two panels.
Option Explicit On
Option Strict On

Imports MELRADEXCommonLib
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Telerik.Windows.Controls

Public Class SchedulerOptionsControl

#Region "Private Declarations, Constructor, etc..."
    Private Const ModuleName As String = "SchedulerOptionsControl"

    Private m_ControlLoaded As Boolean = False

    Private m_JobMissedCollection As New Collection(Of ScheduleMissedItem)

    Private Sub SchedulerOptionsControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try

            ' Loaded can fire more than once for a WPF element, so the flag keeps the list from
            ' being filled a second time.
            If (m_ControlLoaded) Then Exit Sub

            'listbox
            Dim lbi As New ScheduleMissedItem
            lbi.DisplayName = MELRADEX_Msg(5404)
            lbi.MissedType = SyncCommonLib.SyncCommon.JobMissedOptions.DoNotRun
            m_JobMissedCollection.Add(lbi)

            lbi = New ScheduleMissedItem
            lbi.DisplayName = MELRADEX_Msg(5405)
            lbi.MissedType = SyncCommonLib.SyncCommon.JobMissedOptions.RunNext
            m_JobMissedCollection.Add(lbi)

            lbi = New ScheduleMissedItem
            lbi.DisplayName = MELRADEX_Msg(5406)
            lbi.MissedType = SyncCommonLib.SyncCommon.JobMissedOptions.RunImmediately
            m_JobMissedCollection.Add(lbi)

            ' The list box is bound only after all three items have been added.
            lbRunMissedJobs.ItemsSource = m_JobMissedCollection

            'telerik and WPF theme stuff
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(Me.panelSchedMissed, Nothing, Nothing, Nothing, True, True, False)


            m_ControlLoaded = True
        Catch ex As Exception
            cMELRADEX.MELRADEX_DebugNotify(ex, "", MsgBoxStyle.Critical)
            ' The error is reported and then rethrown, so m_ControlLoaded stays False.
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' One list-box entry: the text shown and the missed-job option it stands for.
    ''' </summary>
    Public Class ScheduleMissedItem
        Public Property DisplayName As String
        Public Property MissedType As SyncCommonLib.SyncCommon.JobMissedOptions
    End Class

End Class
