' Stand-in for Telerik's WPF controls: a WPF button.
''' <summary>A button.</summary>
Public Class RadButton
    Inherits Button
End Class
