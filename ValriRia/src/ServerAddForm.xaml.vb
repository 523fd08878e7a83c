Imports DorleTra.MachineName

''' <summary> Form to add a server </summary>
Partial Public Class ServerAddForm

    Const ModuleName = "ServerAddForm"

    Private m_NewServerItem As AgentServiceItem
    Private m_Servers As ObjectModel.ObservableCollection(Of AgentServiceItem)

    ''' <summary> Initializes a new instance of the <see cref="ServerAddForm"/> class. </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary> Handles the Loaded event of the ServerAddForm control. </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e">      The <see cref="RoutedEventArgs"/> instance containing the event data. </param>
    Private Sub ServerAddForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim msgID As Integer
        Try
            msgID = cMELRADEX.MELRADEX_RoutinePush("ServerAddForm.ServerAddForm_Loaded")

            ' set the themes
            g_WPFThemes.SetWindowToTheme(Me)
            g_WPFThemes.SetPanelToTheme(Me.panelPage)
            txtComputerName.Focus()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(msgID)
        End Try
    End Sub

    ''' <summary> Adds the new server. </summary>
    ''' <param name="Servers"> The list of current servers. </param>
    ''' <returns> The newly created service item. </returns>
    Public Function AddNewServer(ByVal Servers As ObjectModel.ObservableCollection(Of AgentServiceItem)) As AgentServiceItem
        Dim Result As AgentServiceItem
        Dim msgID As Integer
        Try
            msgID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddNewServer")

            ' save our variables
            m_Servers = Servers

            ' ShowDialog blocks until this window closes, so m_Servers must be set before it
            ' because the Save handler adds to it.
            Me.ShowDialog()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' The result is read in Finally, so even after an exception the caller gets Nothing
            ' unless Save set DialogResult to True. Cancel or the title bar leaves DialogResult as
            ' Nothing, which does not equal True.
            If Me.DialogResult = True Then
                ' m_NewServerItem is only set by Save, just before it sets DialogResult to True.
                Result = m_NewServerItem
            Else
                Result = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(msgID)
        End Try
        Return Result
    End Function

    ''' <summary> Handles a save button across the add server form. </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e">      The <see cref="RoutedEventArgs"/> instance containing the event data. </param>
    Private Sub btnSaveAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAdd.Click
        Dim msgID As Integer
        Try
            msgID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnSaveAdd_Click")

            ' trim any spaces
            txtComputerName.Text = Trim(txtComputerName.Text)

            ' if they add an agent, let them leave off the slashes
            If txtComputerName.Text.StartsWith("\\") Then
                ' or just remove them
                If txtComputerName.Text = "\\" Then
                    ' A bare "\\" becomes empty so the empty-name check below rejects it; "\\HOST"
                    ' becomes "HOST".
                    txtComputerName.Text = ""
                Else
                    txtComputerName.Text = txtComputerName.Text.Substring(2)
                End If
            End If

            ' validate that they entered something
            If Len(txtComputerName.Text) = 0 Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(4672), Me, , WindowStartupLocation.CenterOwner)
                ' Exit Sub keeps the dialog open for correction, and the Finally block still pops
                ' the routine.
                Exit Sub
            End If

            ' Check for this computer (can't have a new server have the same name as the local server)
            If txtComputerName.Text.ToUpperInvariant = LocalMachine.ComputerNameUpper Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(6505), , , WindowStartupLocation.CenterOwner)
                Exit Sub
            End If

            ' check for it already being defined
            If ValriRiaLib.ServiceConfig.ComputerAlreadyDefined(txtComputerName.Text) Then
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(6272) & MELRADEX_Msg(6273), , , WindowStartupLocation.CenterOwner)
                Exit Sub
            End If

            ' if they entered a ".", then check to make sure they know what they are doing
            If txtComputerName.Text.Contains(".") Then
                ' The rejecting checks run first, so the user is only asked to confirm a dotted
                ' name that has already passed them. Declining leaves the dialog open.
                If Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(6274) & MELRADEX_Msg(6275) & MELRADEX_Msg(6276), Me, , WindowStartupLocation.CenterOwner) Then Exit Sub
            End If

            ' Create this service
            Dim ServiceConfig As ValriRiaLib.ServiceConfig
            ServiceConfig = ValriRiaLib.ServiceConfig.FindOrCreateServiceConfig(txtComputerName.Text)

            ' Save our new server
            m_NewServerItem = New AgentServiceItem(ServiceConfig)
            ' The item goes into the shared list before the file is written. If WriteXMLDatabase
            ' throws, the item stays in m_Servers but DialogResult is never set, so AddNewServer
            ' returns Nothing.
            m_Servers.Add(m_NewServerItem)
            ValriRiaLib.ServiceConfig.WriteXMLDatabase()

            ' let them know it worked
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(6308) & MELRADEX_Msg(6309), , , WindowStartupLocation.CenterOwner)

            Me.DialogResult = True
            Me.Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(msgID)
        End Try
    End Sub

    ''' <summary> Handles a cancel button. </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e">      The <see cref="RoutedEventArgs"/> instance containing the event data. </param>
    Private Sub btnCancelAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelAdd.Click
        Dim msgID As Integer
        Try
            msgID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnCancelAdd_Click")

            ' just close it
            Me.Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(msgID)
        End Try
    End Sub

    ''' <summary> Handle the window resizing </summary>
    Private Sub ServerAddForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' make sure the window buttons are visible
        MELRADEXWPFThemeLib.WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
