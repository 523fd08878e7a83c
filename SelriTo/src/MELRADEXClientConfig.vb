Imports System.Collections.ObjectModel

''' <summary>
''' The client configuration of the endpoint program: it hands the theme and the list of schedulers
''' on to the client's windows (ClientConfigGlobals), and shows messages at the program's tray icon.
''' </summary>
Public Class MELRADEXClientConfig
    Private ReadOnly m_NotifyIcon As Windows.Forms.NotifyIcon
    Private ReadOnly m_Dispatcher As Windows.Threading.Dispatcher

    ''' <param name="ServiceSet">Not used; the windows reach the services through the schedulers' items.</param>
    ''' <param name="ClientAppIcon">Not used: the windows show their own icon.</param>
    Public Sub New(clsMELRADEX As MELRADEXCommon, ServiceSet As MELRADEXComServiceSetLib.ComServiceSet, WPFThemes As MELRADEXWPFThemeLib.WPFTheme,
                   Servers As ObservableCollection(Of SchedulerServiceItem), NotifyIcon As Windows.Forms.NotifyIcon,
                   Dispatcher As Windows.Threading.Dispatcher, ClientAppIcon As Windows.Media.ImageSource)
        ClientConfigGlobals.g_WPFThemes = WPFThemes
        ClientConfigGlobals.g_Servers = Servers
        m_NotifyIcon = NotifyIcon
        m_Dispatcher = Dispatcher
    End Sub

    ''' <summary>Shows Text in a balloon at the tray icon for Timeout milliseconds, from any thread.</summary>
    Public Sub DisplayBalloonTip(Text As String, Timeout As Integer, Title As String, Icon As Windows.Forms.ToolTipIcon)
        m_Dispatcher.BeginInvoke(Sub() m_NotifyIcon.ShowBalloonTip(Timeout, Title, Text, Icon))
    End Sub
End Class
