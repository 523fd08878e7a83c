Imports DorleTra
Imports MELRADEXEnumLib.MFTEnums

''' <summary>
''' The window of the endpoint tray program: its icon in the notification area, which shows the
''' program's state and its messages, with Exit in its menu. It makes the program's common object,
''' runs AppInit, and ends the program on Exit. Calls from other threads go through its Dispatcher.
''' </summary>
Public Class SyncEndpointWindow
    Inherits Windows.Threading.DispatcherObject

    ''' <summary>Set once the program starts ending: no new job is started.</summary>
    Public Shared Property StartingShutDown As Boolean
    ''' <summary>Set once the program is ending: service events are no longer handled.</summary>
    Public Shared Property ShutDown As Boolean

    Private m_NotifyIcon As Windows.Forms.NotifyIcon
    Private ReadOnly m_AppInit As New SyncEndpointAppInitialize

    Public Sub New()
        cMELRADEX = New MELRADEXCommon("SureSync", MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion, MELRADEX_AssemblyFileVersion, True,
                                       MELRADEXCommon.MELRADEXProgramIds.MELRADEXClientAgent)
        g_WPFThemes = New MELRADEXWPFThemeLib.WPFTheme(cMELRADEX, Windows.Application.Current, "")
        g_SyncEndpointWindow = Me
    End Sub

    ''' <summary>Milliseconds a balloon at the tray icon shows.</summary>
    Public ReadOnly Property PopUpDisplayTime As Integer = 5000

    ''' <summary>The trace folder of this computer's service configuration; a job started traces there when it is set.</summary>
    Public ReadOnly Property TracePath As String
        Get
            Return SelriTo.AppInitUtil.LocalServiceConfig.TracePath
        End Get
    End Property

    ''' <summary>The jobs trace (/T), as this computer's service configuration traces all run tasks.</summary>
    Public ReadOnly Property TraceClientJob As Boolean
        Get
            Return (SelriTo.AppInitUtil.LocalServiceConfig.Flags And (Server_ServiceConfigsFlags.TraceAllRunTasks Or Server_ServiceConfigsFlags.TraceAllWRunTasks)) <> 0
        End Get
    End Property

    ''' <summary>The jobs trace into the wrap trace (TraceAllWRunTasks).</summary>
    Public ReadOnly Property TraceClientWrap As Boolean
        Get
            Return (SelriTo.AppInitUtil.LocalServiceConfig.Flags And Server_ServiceConfigsFlags.TraceAllWRunTasks) <> 0
        End Get
    End Property

    ''' <summary>The jobs trace their journal work (TraceJrnlService).</summary>
    Public ReadOnly Property TraceClientJournal As Boolean
        Get
            Return (SelriTo.AppInitUtil.LocalServiceConfig.Flags And Server_ServiceConfigsFlags.TraceJrnlService) <> 0
        End Get
    End Property

    ''' <summary>Shows the tray icon and runs AppInit; the program ends when it can't start.</summary>
    Public Sub Open()
        m_NotifyIcon = New Windows.Forms.NotifyIcon With {.Icon = Drawing.SystemIcons.Application, .Text = cMELRADEX.ProductName, .Visible = True,
                                                           .ContextMenu = New Windows.Forms.ContextMenu({New Windows.Forms.MenuItem("Exit", Sub() Close())})}
        If m_AppInit.AppInit(m_NotifyIcon, Dispatcher, Nothing) Then SetAppStatusIcon() Else Close()
    End Sub

    ''' <summary>The tray icon tells the state: a warning while a scheduler is not connected, information while a job runs.</summary>
    Public Sub SetAppStatusIcon()
        If m_NotifyIcon Is Nothing Then Exit Sub
        If g_Servers.Any(Function(s) Not s.ReportedAsConnected) Then
            m_NotifyIcon.Icon = Drawing.SystemIcons.Warning
        ElseIf g_MonitorJobs.Any(Function(j) j.IsRunning) Then
            m_NotifyIcon.Icon = Drawing.SystemIcons.Information
        Else
            m_NotifyIcon.Icon = Drawing.SystemIcons.Application
        End If
    End Sub

    ''' <summary>Ends the program: no more jobs or events, the icon and the services closed.</summary>
    Public Sub Close()
        StartingShutDown = True
        ShutDown = True
        cMELRADEX.MELRADEX_TerminateProgram = True
        m_NotifyIcon.Dispose()
        m_AppInit.Dispose()
        If ServiceSet IsNot Nothing Then ServiceSet.Dispose()
        cMELRADEX.cMELRADEXLog.LogStop()
        Windows.Application.Current.Shutdown()
    End Sub
End Class
