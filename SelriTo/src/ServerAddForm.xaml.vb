Imports ComServiceConfigLib
Imports Telerik.Windows.Controls

Friend Class ServerAddForm

   '''Name of the module (this one) to use in common message boxes - helps translatability and uniformity
   Private Const ModuleName As String = "ServerAddForm"

   '''The value (if any) that was entered or selected on the dialog
   Private m_ServerName As String = ""

   Public Sub New()
      InitializeComponent()
   End Sub


   Private Sub ServerAddForm_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

      Dim hFn As Int32
      Try

         hFn = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.ServerAddForm_Loaded", -2)

         ClientConfigGlobals.g_WPFThemes.SetWindowToTheme(Me)
         ClientConfigGlobals.g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

         '--- Set focus on the first control - the others will go automatically
         txtComputerName.Focus()

      Catch ex As Exception
         MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
      Finally
         ' The pop sits in Finally so that every exit, including Exit Sub and exceptions, pairs
         ' with the push.
         cMELRADEX.MELRADEX_RoutinePop(hFn)
      End Try

   End Sub


   '''<summary> Display the dialog to add a new server (with a chosen computer name) </summary>
   '''<returns> the name of the server added (which will be the computer name for now) -
   '''          nothing if the user cancelled </returns>
   Public Function AddNewServer() As String

      Dim hFn As Int32
      Try

         hFn = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.AddNewServer", -2)

         ' ShowDialog blocks until the window closes, so m_ServerName is read only after Save or
         ' Cancel.
         Me.ShowDialog()

         Return m_ServerName

      Catch ex As Exception
         MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
         Return m_ServerName
      Finally
         cMELRADEX.MELRADEX_RoutinePop(hFn)
      End Try

   End Function


   '''<summary> Save what's been entered (if anything) by the user </summary>
   Private Sub btnSaveAdd_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSaveAdd.Click

      Dim hFn As Int32
      Try

         hFn = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.btnSaveAdd_Click", -2)

         '---------------------------------------------------------------------------------------
         '--- Trim away beginning and end spaces, and then get rid of the leading double-backslash
         '--- if the user added one (also making sure that there are still chars left)
         txtComputerName.Text = txtComputerName.Text.Trim
         If txtComputerName.Text.StartsWith("\\") Then
            ' Trim runs first so "  \\srv1 " becomes "srv1"; only one leading pair of backslashes
            ' is removed.
            txtComputerName.Text = txtComputerName.Text.Substring(2)
         End If
         ' This check follows the strip, so an entry of just "\\" counts as blank.
         If Len(txtComputerName.Text) = 0 Then
            ' Server name text cannot be blank
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(4672), Me, Nothing, Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
            ' Exiting here keeps the dialog open, and the Finally block still pops the routine
            ' entry.
            Exit Sub
         End If

         '--- Check that this computer is currently defined on this client's list of computers
         Dim bFound As Boolean = False
         For Each ServerName As SchedulerServiceItem In g_Servers
            ' The comparison ignores case, so "SRV1" matches an existing "srv1"; the stripped name
            ' is compared, so "\\srv1" matches too.
            If ServerName.ComService.MachineName.ComputerName.Equals(txtComputerName.Text, StringComparison.InvariantCultureIgnoreCase) Then
               bFound = True
               Exit For
            End If
         Next
         If bFound Then
            ' Server already exists, change it instead
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(6272) & MELRADEX_Msg(6273), Nothing, Nothing, Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If

         '--- Give a warning if you can't resolve the computer name as a unique machine on the domain
         '      (it could be entered differently on the client but resolved (based on IP address) to a
         '       machine with a different name, which would not be allowed)
         If txtComputerName.Text.Contains(".") Then
            ' Any name containing a dot needs confirmation; declining leaves the dialog open with
            ' the text kept for editing.
            If Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(6274) & MELRADEX_Msg(6275) & MELRADEX_Msg(6276), Me, Nothing, Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
               Exit Sub
            End If
         End If

         '--- Save the new server entered by user, and close the dialog
         m_ServerName = txtComputerName.Text

         ' m_ServerName is set only here, so any other way of closing leaves it "" and
         ' AddNewServer returns an empty string.
         Me.Close()

      Catch ex As Exception
         MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
      Finally
         cMELRADEX.MELRADEX_RoutinePop(hFn)
      End Try

   End Sub


   '''<summary> Just close the window if there's nothing else to do! </summary>
   Private Sub btnCancelAdd_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancelAdd.Click

      Dim hFn As Int32
      Try

         hFn = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.btnCancelAdd_Click", -2)

         Me.Close()

      Catch ex As Exception
         MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
      Finally
         cMELRADEX.MELRADEX_RoutinePop(hFn)
      End Try

   End Sub


   Private Sub ServerAddForm_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs) Handles Me.SizeChanged
      ' SizeToContent can grow the window, so it is refitted onto the screen after each size
      ' change.
      MELRADEXWPFLib.WPFScreen.FitOntoScreen(Me, e)
   End Sub


End Class   ' ServerAddForm
