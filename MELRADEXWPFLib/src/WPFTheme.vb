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
        LoadTheme(ThemeName)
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
    ''' <summary>The themes a program can choose, by name: WPF's own themes.</summary>
    Public Shared ReadOnly Property Themes As New SortedDictionary(Of String, String) From {
        {"aero", "Aero"}, {"aero2", "Aero2"}, {"aerolite", "AeroLite"}, {"classic", "Classic"}, {"luna", "Luna"}, {"royale", "Royale"}}

    ''' <summary>The theme in use: the one the program names, else the one saved by SaveThemeChange; "" for the
    ''' system's own.</summary>
    Public Shared Property ThemeName As String = ""

    ''' <summary>True when no theme is chosen and the system's own is in use.</summary>
    Public Shared ReadOnly Property IsDefaultTheme As Boolean
        Get
            Return Not Themes.ContainsKey(ThemeName)
        End Get
    End Property

    ''' <summary>The file that holds the chosen theme's name.</summary>
    Private ReadOnly Property ThemeFile As String
        Get
            Return m_Common.SharedDataFolderForProductVersion & "WPFTheme.txt"
        End Get
    End Property

    Private Sub LoadTheme(Name As String)
        If Len(Name) = 0 AndAlso IO.File.Exists(ThemeFile) Then Name = IO.File.ReadAllText(ThemeFile).Trim
        ThemeName = Name
    End Sub

    ''' <summary>Saves Name ("" for the system's own) as the theme of the programs' next start.</summary>
    Public Sub SaveThemeChange(Name As String)
        IO.Directory.CreateDirectory(m_Common.SharedDataFolderForProductVersion)
        IO.File.WriteAllText(ThemeFile, Name)
    End Sub

    ''' <summary>The resources of the theme in use (a ResourceDictionary), or Nothing for the system's own.</summary>
    Private Function ThemeResources() As Object
        If IsDefaultTheme Then Return Nothing
        Dim Name As String = Themes(ThemeName)
        Dim FileName As String = ThemeName & If(ThemeName = "classic", "", ".normalcolor")
        Return New ResourceDictionary With {.Source = New Uri("/PresentationFramework." & Name & ";component/themes/" & FileName & ".xaml", UriKind.Relative)}
    End Function

    ''' <summary>Gives Element (and through its resources, its children) the theme in use, and the brushes given.</summary>
    Private Sub ApplyTheme(Element As Object, Background As Object, Foreground As Object, BorderBrush As Object, WithChildren As Boolean)
        If WithChildren AndAlso Not IsDefaultTheme Then Telerik.Windows.Controls.StyleManager.SetTheme(DirectCast(Element, DependencyObject), ThemeResources())
        If Foreground IsNot Nothing Then Documents.TextElement.SetForeground(DirectCast(Element, DependencyObject), DirectCast(Foreground, Media.Brush))
        Dim Control = TryCast(Element, Controls.Control)
        If Control IsNot Nothing Then
            If Background IsNot Nothing Then Control.Background = DirectCast(Background, Media.Brush)
            If BorderBrush IsNot Nothing Then Control.BorderBrush = DirectCast(BorderBrush, Media.Brush)
        ElseIf TypeOf Element Is Controls.Panel AndAlso Background IsNot Nothing Then
            DirectCast(Element, Controls.Panel).Background = DirectCast(Background, Media.Brush)
        End If
    End Sub

    ''' <summary>Gives a window the theme in use.</summary>
    Public Sub SetWindowToTheme(Win As Object)
        ApplyTheme(Win, Nothing, Nothing, Nothing, True)
    End Sub

    ''' <summary>Gives a control the given brushes and, with WithChildren, the theme in use for itself and its children.</summary>
    Public Sub SetControlToTheme(Control As Object, Optional Background As Object = Nothing, Optional Foreground As Object = Nothing,
                                 Optional BorderBrush As Object = Nothing, Optional WithChildren As Boolean = True)
        ApplyTheme(Control, Background, Foreground, BorderBrush, WithChildren)
    End Sub

    ''' <summary>Gives a panel the theme in use (WithChildren), the Foreground given (WithForeground) and the
    ''' Background given (WithBackground).</summary>
    Public Sub SetPanelToTheme(Panel As Object, Optional Background As Object = Nothing, Optional Foreground As Object = Nothing,
                               Optional BorderBrush As Object = Nothing, Optional WithChildren As Boolean = True,
                               Optional WithForeground As Boolean = True, Optional WithBackground As Boolean = False)
        ApplyTheme(Panel, If(WithBackground, Background, Nothing), If(WithForeground, Foreground, Nothing), BorderBrush, WithChildren)
    End Sub

    ''' <summary>Gives a RadGridView the theme in use.</summary>
    Public Sub SetRadGridviewTheme(Grid As Object)
        ApplyTheme(Grid, Nothing, Nothing, Nothing, True)
    End Sub

    ''' <summary>Gives a RadTabControl the theme in use.</summary>
    Public Sub SetRadTabTheme(TabControl As Object)
        ApplyTheme(TabControl, Nothing, Nothing, Nothing, True)
    End Sub
End Class
