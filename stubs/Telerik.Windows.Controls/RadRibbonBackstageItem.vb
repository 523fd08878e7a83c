' Stand-in for Telerik's WPF controls: an item of a ribbon's backstage, a WPF menu item.
''' <summary>An item of a RadRibbonBackstage; Click follows a click on it. An item that is not selectable
''' only runs its Click.</summary>
Public Class RadRibbonBackstageItem
    Inherits MenuItem

    Public Property IsSelectable As Boolean = True
End Class
