' Shows a modal WPF dialog that asks the user how to handle a request to cancel a running sync job
' or monitor, and turns the answer into a SyncCancelChoices value. GetUserResponse sets up the
' options for the current mode and shows the window. After the window closes, it reads the
' m_OKClicked flag set by the OK handler, together with the option buttons. The Loaded handler
' applies the theme and shows the preserve-locks checkbox when locking is in use. Closing is
' refused while the window is disabled. Every traced handler pushes a routine frame and pops it in
' Finally.
Option Strict Off
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra.MELRADEXCommon
Imports MELRADEXWPFLib
Imports SyncCommonLib.Globals
Imports MELRADEXComServiceSetLib
Imports ValriRiaLib


Public Class CancelJobDialog

	Private Const ModuleName As String = "SPICancelJob"

	''' <summary>
	''' Set only by the OK handler and read after ShowDialog returns, so closing the window any
	''' other way yields IgnoreRequest.
	''' </summary>
	Private m_OKClicked As Boolean

    ''' <summary>
    ''' PreserveLocks is written only when OK was clicked; otherwise the caller's value is left as
    ''' it was.
    ''' </summary>
    Friend Function GetUserResponse(IsMonitor As Boolean, ByRef PreserveLocks As Boolean) As Globals.SyncCancelChoices
        Dim RoutineFrame As Integer
        Try
            Dim ret_val As SyncCancelChoices 'return value
            ' The frame pushed here is popped in Finally, so the push and pop stay balanced on
            ' every exit path, including exceptions.
            RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetUserResponse", -2)
            Icon = frmStatus.Icon 'set cancel icon the same as the status window
            Me.Hide()
            ' In monitor mode there is no relation step to skip, so that option is hidden and the
            ' cancel option gets the caption from message 5340.
            If IsMonitor Then
                Me.optSkipRelation.Visibility = Visibility.Hidden
                Me.optCancelJob.Content = MELRADEX_Msg(5340)
            End If
            If Not IsMonitor Then
                ' A plain job has no relation steps, so skip-step is hidden for it as well.
                If g_CurrentStatus.JobStatus.JobType = SyncObjectTypes.SyncJob Then
                    Me.optSkipRelation.Visibility = Visibility.Hidden
                End If
                optSkipRelation.Tag = SyncCancelChoices.CancelSkipStep
            End If
            optCancelJob.Tag = SyncCancelChoices.CancelSkipJob
            optNoCancel.Tag = SyncCancelChoices.IgnoreRequest
            ' Blocks until the window closes; the result is then read from the controls and
            ' m_OKClicked.
            ShowDialog()
            'Now interpret the answer, based on whether OK or Cancel was clicked and if not OK then ignore the request
            If m_OKClicked Then
                PreserveLocks = Me.chkPreserveLocks.IsChecked.Value
                ' Options are checked in priority order: cancel job, then skip relation, else
                ' ignore. A Nothing IsChecked counts as False in an If.
                If Me.optCancelJob.IsChecked Then
                    ret_val = SyncCancelChoices.CancelSkipJob
                ElseIf Me.optSkipRelation.IsChecked Then
                    ret_val = SyncCancelChoices.CancelSkipStep
                Else
                    ret_val = SyncCancelChoices.IgnoreRequest
                End If
            Else
                ret_val = SyncCancelChoices.IgnoreRequest
            End If
            Return ret_val
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
        End Try
    End Function

    Private Sub btnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click
		m_OKClicked = True
		Me.Close()
	End Sub

    Private Sub MELRADEXCancelJob_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim RoutineFrame As Integer
        Try
            RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SPICancelJob_Closing", -2)
            ' Keeps a disabled window from being closed.
            If Not Me.IsEnabled Then
                e.Cancel = True
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
        End Try
    End Sub

    Private Sub MELRADEXCancelJob_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Dim RoutineFrame As Integer
        Try
            RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SPICancelJob_Initialized", -2)
            ' Only this product category gets its own icon here; the frmStatus icon assigned later
            ' in GetUserResponse replaces it.
            If cMELRADEX.ProductCategory = ProductCategories.MProSyncStatusD Then
                Dim iconUri As New Uri("pack://application:,,,/SyncStatusD;component/Graphics/MProSyncStatusD.ico", UriKind.RelativeOrAbsolute)
                Me.Icon = BitmapFrame.Create(iconUri)
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
        End Try
    End Sub

    Private Sub MELRADEXCancelJob_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim RoutineFrame As Integer
        Try
            RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SPICancelJob_Loaded", -2)
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage, Nothing, Nothing, Nothing, True, True, False)
            ' The checkbox is only made visible when locking is used; otherwise it keeps its XAML
            ' visibility.
            If g_UsesLocking Then
                chkPreserveLocks.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
        End Try
    End Sub

    Private Sub MELRADEXCancelJob_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' Moves or resizes the window so that it stays on the screen after each size change.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
