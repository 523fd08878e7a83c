''' <summary>The programs' themed dialogs: alerts, confirmations and error notices, shown over an owner
''' window, or written to the trace when the program has no user interface.</summary>
Public Class WPFTheme
    Private ReadOnly m_Common As DorleTra.MELRADEXCommon
    Private ReadOnly m_Application As Application
    Private ReadOnly m_ThemeName As String

    Public Sub New(clsMELRADEX As DorleTra.MELRADEXCommon, App As Application, ThemeName As String)
        m_Common = clsMELRADEX
        m_Application = App
        m_ThemeName = ThemeName
    End Sub

    ''' <summary>Shows Message with an OK button.</summary>
    Public Sub DisplayAlert(Message As String, Optional Owner As Window = Nothing, Optional Title As String = Nothing,
                            Optional Location As WindowStartupLocation = WindowStartupLocation.CenterOwner,
                            Optional Image As Object = Nothing, Optional MaxWidth As Double = 400)
        Show(Message, Owner, Title, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>Asks Message with Yes and No; True for Yes. Without a user interface the answer is No.</summary>
    Public Function DisplayConfirm(Message As String, Optional Owner As Window = Nothing, Optional Title As String = Nothing,
                                   Optional Location As WindowStartupLocation = WindowStartupLocation.CenterOwner,
                                   Optional Image As Object = Nothing, Optional MaxWidth As Double = 400,
                                   Optional DefaultYes As Boolean = True) As Boolean
        Return Show(Message, Owner, Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
    End Function

    ''' <summary>Records ex as the current error and tells the user of it, with Message in front when given.</summary>
    Public Sub DebugNotify(ex As Exception, Optional Owner As Window = Nothing, Optional Message As String = "", Optional Caption As String = "")
        MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, Message)
        Show(m_Common.MELRADEXErr_Description, Owner, Caption, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Function Show(Message As String, Owner As Window, Title As String, Buttons As MessageBoxButton, Image As MessageBoxImage) As MessageBoxResult
        If m_Common.NoUserInterface Then
            m_Common.cMELRADEXLog.InsertMsg("Alert: " & Message, True)
            Return MessageBoxResult.No
        End If
        If Len(Title) = 0 Then Title = m_Common.ProductName
        If Owner Is Nothing AndAlso m_Application IsNot Nothing Then Owner = m_Application.MainWindow
        If Owner Is Nothing Then Return MessageBox.Show(Message, Title, Buttons, Image)
        Return MessageBox.Show(Owner, Message, Title, Buttons, Image)
    End Function
End Class
