''' <summary>The endpoint tray program: its window, the tray icon, runs until the icon's Exit.</summary>
Partial Public Class Application
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        Call New SyncEndpointWindow().Open()
    End Sub
End Class
