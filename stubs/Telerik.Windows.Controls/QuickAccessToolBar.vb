' Stand-in for Telerik's WPF controls: the quick access tool bar of a ribbon, a WPF tool bar.
''' <summary>The buttons shown beside a RadRibbonView's application button.</summary>
Public Class QuickAccessToolBar
    Inherits ToolBar
End Class
