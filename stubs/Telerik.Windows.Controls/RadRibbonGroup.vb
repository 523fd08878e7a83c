' Stand-in for Telerik's WPF controls: a group of a ribbon tab, a WPF headered items control shown as a
' group box (Themes/Generic.xaml).
''' <summary>A group of buttons under its Header.</summary>
Public Class RadRibbonGroup
    Inherits HeaderedItemsControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RadRibbonGroup), New FrameworkPropertyMetadata(GetType(RadRibbonGroup)))
    End Sub
End Class
