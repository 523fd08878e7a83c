' Stand-in for Telerik's WPF controls: the theme of an element, given as a resource dictionary that is
' merged into the element's resources.
''' <summary>The attached Theme of an element: a ResourceDictionary (a WPF theme) that the element and its
''' children take their styles from. Setting another theme replaces the one set before.</summary>
Public NotInheritable Class StyleManager
    Public Shared ReadOnly ThemeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Theme", GetType(Object), GetType(StyleManager), New PropertyMetadata(Nothing, AddressOf OnThemeChanged))

    Public Shared Function GetTheme(element As DependencyObject) As Object
        Return element.GetValue(ThemeProperty)
    End Function

    Public Shared Sub SetTheme(element As DependencyObject, value As Object)
        element.SetValue(ThemeProperty, value)
    End Sub

    Private Shared Sub OnThemeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Element = TryCast(d, FrameworkElement)
        If Element Is Nothing Then Return
        Dim Merged = Element.Resources.MergedDictionaries
        If TypeOf e.OldValue Is ResourceDictionary Then Merged.Remove(DirectCast(e.OldValue, ResourceDictionary))
        If TypeOf e.NewValue Is ResourceDictionary Then Merged.Add(DirectCast(e.NewValue, ResourceDictionary))
    End Sub
End Class
