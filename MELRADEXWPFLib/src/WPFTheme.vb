''' <summary>The programs' themed dialogs: alerts, confirmations and error notices, shown over an owner
''' window, or written to the trace when the program has no user interface. The WPF types stay inside
''' the methods that show a window, so that a program without a user interface loads this class
''' where WPF can't be had.</summary>
Public Class WPFTheme
    Private ReadOnly m_Common As DorleTra.MELRADEXCommon
    Private ReadOnly m_Application As Object
    Private ReadOnly m_ThemeName As String

    ''' <param name="App">The program's System.Windows.Application, or Nothing.</param>
    Public Sub New(clsMELRADEX As DorleTra.MELRADEXCommon, App As Object, ThemeName As String)
        m_Common = clsMELRADEX
        m_Application = App
        m_ThemeName = ThemeName
    End Sub

    ''' <summary>Shows Message with an OK button over Owner (a Window).</summary>
    Public Sub DisplayAlert(Message As String, Optional Owner As Object = Nothing, Optional Title As String = Nothing,
                            Optional Location As Object = Nothing, Optional Image As Object = Nothing, Optional MaxWidth As Double = 400)
        If Not Traced(Message) Then ShowBox(Message, Owner, Title, False)
    End Sub

    ''' <summary>Asks Message with Yes and No; True for Yes. Without a user interface the answer is No.</summary>
    Public Function DisplayConfirm(Message As String, Optional Owner As Object = Nothing, Optional Title As String = Nothing,
                                   Optional Location As Object = Nothing, Optional Image As Object = Nothing, Optional MaxWidth As Double = 400,
                                   Optional DefaultYes As Boolean = True) As Boolean
        If Traced(Message) Then Return False
        Return ShowBox(Message, Owner, Title, True)
    End Function

    ''' <summary>Records ex as the current error and tells the user of it, with Message in front when given.</summary>
    Public Sub DebugNotify(ex As Exception, Optional Owner As Object = Nothing, Optional Message As String = "", Optional Caption As String = "")
        MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, Message)
        DisplayAlert(m_Common.MELRADEXErr_Description, Owner, Caption)
    End Sub

    ''' <summary>Without a user interface, writes Message to the trace and returns True.</summary>
    Private Function Traced(Message As String) As Boolean
        If Not m_Common.NoUserInterface Then Return False
        m_Common.cMELRADEXLog.InsertMsg("Alert: " & Message, True)
        Return True
    End Function

    ''' <summary>A message box over Owner, or over the application's main window; True for Yes.</summary>
    Private Function ShowBox(Message As String, Owner As Object, Title As String, YesNo As Boolean) As Boolean
        If Len(Title) = 0 Then Title = m_Common.ProductName
        Dim OwnerWindow As Window = If(TryCast(Owner, Window), TryCast(m_Application, Application)?.MainWindow)
        Dim Buttons As MessageBoxButton = If(YesNo, MessageBoxButton.YesNo, MessageBoxButton.OK)
        Dim Image As MessageBoxImage = If(YesNo, MessageBoxImage.Question, MessageBoxImage.Information)
        If OwnerWindow Is Nothing Then Return MessageBox.Show(Message, Title, Buttons, Image) = MessageBoxResult.Yes
        Return MessageBox.Show(OwnerWindow, Message, Title, Buttons, Image) = MessageBoxResult.Yes
    End Function
End Class
