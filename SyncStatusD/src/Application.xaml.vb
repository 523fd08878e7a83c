''' <summary>
''' Main, the splash and InitializeComponent live in the partial designer file.
''' </summary>
Public Class Application

  ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
  ' can be handled in this file.

  Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
    <Global.System.Diagnostics.DebuggerHidden()> _
    Get
      ' A new AssemblyInfo for this assembly is built on every read of Info.
      Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
    End Get
  End Property
End Class
