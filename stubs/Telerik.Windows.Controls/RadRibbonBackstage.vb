' Stand-in for Telerik's WPF controls: the backstage of a ribbon, a WPF menu.
''' <summary>The items that a RadRibbonView's application button opens.</summary>
Public Class RadRibbonBackstage
    Inherits Menu

    Public Sub New()
        ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(StackPanel)))
    End Sub
End Class
