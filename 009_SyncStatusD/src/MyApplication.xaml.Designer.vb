Option Strict On
Option Explicit On

Imports System

Partial Public Class Application
    Inherits Global.System.Windows.Application

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent()

        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Me.StartupUri = New Global.System.Uri("DetailDisplay.xaml", Global.System.UriKind.Relative)

        Global.System.Windows.Application.LoadComponent(Me, New Global.System.Uri("/SyncStatusD;component/application.xaml", Global.System.UriKind.Relative))
    End Sub

    '''<summary>
    '''Application Entry Point.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.STAThreadAttribute()>  _
    Public Shared Sub Main()
  Dim splash As New System.Windows.SplashScreen("splashloading.png") 'This needs to be on your project as a resource
  splash.Show(True)

        Dim app As New Application
        app.InitializeComponent()
        app.Run()
    End Sub

    Private _contentLoaded As Boolean
End Class
