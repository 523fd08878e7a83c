' Stand-in for Telerik's WPF controls: the window of a ribbon, a WPF window.
''' <summary>A window that holds a RadRibbonView.</summary>
Public Class RadRibbonWindow
    Inherits Window
End Class
