Public Partial Class AlertOptionsControl
  Private Const ModuleName As String = "AlertOptionsControl"

  Private m_AlertOptions As AlertOptions = Nothing
  Private m_ControlLoaded As Boolean = False

  Private Sub AlertUsers_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' RunMELRADEXAlert waits for the utility to exit and catches its own exceptions, so the
    ' control is always re-enabled afterwards.
    Me.IsEnabled = False
    m_AlertOptions.RunMELRADEXAlert()
    Me.IsEnabled = True
  End Sub

  Private Sub AlertOptionsControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Dim MSG As Integer

    Try
      MSG = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("AlertOptionsControl.AlertOptionsControl_Loaded")
      'only want this to happen once!
      If Not m_ControlLoaded Then
        ' Loaded fires again each time the control is re-added to the visual tree.
        g_WPFThemes.SetControlToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
        m_ControlLoaded = True
      End If
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "")
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MSG)
    End Try

  End Sub

  Public Sub New(ByVal AlertOptionsCls As AlertOptions)

    ' This call is required by the designer.
    InitializeComponent()
    m_AlertOptions = AlertOptionsCls

  End Sub


End Class
