' Stand-in for Telerik's WPF controls: WPF's wrap panel.
''' <summary>A panel that wraps its children.</summary>
Public Class WrapPanel
    Inherits System.Windows.Controls.WrapPanel
End Class
