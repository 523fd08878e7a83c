Option Strict On
Option Explicit On

Imports System

Partial Public Class Application
    Inherits Global.System.Windows.Application
End Class
