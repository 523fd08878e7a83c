' Stand-in for Telerik's WPF controls: a tool tip set through WPF's ToolTipService.
''' <summary>The attached ToolTip of an element, handed on to WPF's tool tip of that element.</summary>
Public NotInheritable Class ToolTipService
    Public Shared ReadOnly ToolTipProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ToolTip", GetType(Object), GetType(ToolTipService), New PropertyMetadata(Nothing, AddressOf OnToolTipChanged))

    Public Shared Function GetToolTip(element As DependencyObject) As Object
        Return element.GetValue(ToolTipProperty)
    End Function

    Public Shared Sub SetToolTip(element As DependencyObject, value As Object)
        element.SetValue(ToolTipProperty, value)
    End Sub

    Private Shared Sub OnToolTipChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        System.Windows.Controls.ToolTipService.SetToolTip(d, e.NewValue)
    End Sub
End Class
