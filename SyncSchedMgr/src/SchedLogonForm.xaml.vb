''' <summary>Asks for the account (txtUserId, txtPassword) that the scheduler service is to run under.</summary>
Public Class SchedLogonForm
    Private ReadOnly m_PasswordRequired As Boolean

    ''' <param name="UserIdReadOnly">True to show UserId without letting it be changed.</param>
    ''' <param name="PasswordRequired">True to refuse an empty password.</param>
    Public Sub New(UserId As String, Password As String, UserIdReadOnly As Boolean, PasswordRequired As Boolean)
        InitializeComponent()
        txtUserId.Text = UserId
        txtUserId.IsReadOnly = UserIdReadOnly
        txtPassword.Password = Password
        m_PasswordRequired = PasswordRequired
    End Sub

    Private Sub SchedLogonForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
        txtUserId.Focus()
    End Sub

    ''' <summary>Closes with True once a user, and a password where one is required, are given.</summary>
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Len(Trim(txtUserId.Text)) = 0 Then
            txtUserId.Focus()
        ElseIf m_PasswordRequired AndAlso txtPassword.Password.Length = 0 Then
            txtPassword.Focus()
        Else
            DialogResult = True
        End If
    End Sub
End Class
