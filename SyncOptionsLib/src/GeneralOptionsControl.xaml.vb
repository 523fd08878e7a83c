' A WPF control that applies the current theme to itself on first load and edits the theme choice
' of the GeneralOptions instance it is given.
Imports System.Windows
Imports MELRADEXDBLib4
Imports MELRADEXWPFThemeLib
Imports Telerik.Windows.Controls

Public Class GeneralOptionsControl
    Private Const ModuleName As String = "GeneralOptionsControl"
    Private m_OptionsClass As GeneralOptions
    Private m_IgnoreEvents As Boolean
    Private m_ControlLoaded As Boolean = False
    Public Sub New(OptionsClass As GeneralOptions)

        m_OptionsClass = OptionsClass

        InitializeComponent()


    End Sub
    Private Sub GeneralOptionsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire more than once, so theming and the initial selection run only the first
        ' time.
        If Not m_ControlLoaded Then
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            ' Suppresses SelectionChanged while the stored theme is preselected, so loading the
            ' control does not register as a change.
            m_IgnoreEvents = True
            ' -- make control values bind to the variables in the class
            comboTheme.SelectedValue = m_OptionsClass.ThemeName
            m_IgnoreEvents = False
            m_ControlLoaded = True
        End If
    End Sub

    Private Sub comboTheme_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles comboTheme.SelectionChanged
        If m_IgnoreEvents = False Then
            ' A cleared selection is ignored, so the theme name is never set from an empty
            ' selection.
            If comboTheme.SelectedItem Is Nothing Then

                Exit Sub
            End If

            m_OptionsClass.ThemeName = cMELRADEX.MELRADEX_StringFromObj(comboTheme.SelectedValue)
        End If

    End Sub

End Class
