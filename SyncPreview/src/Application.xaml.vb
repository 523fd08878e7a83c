Imports System.Windows

Partial Public Class Application
End Class
