' Stand-in for Telerik's WPF controls: a WPF tab item.
''' <summary>A tab of a RadTabControl.</summary>
Public Class RadTabItem
    Inherits TabItem
End Class
