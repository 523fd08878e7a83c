' Stand-in for Telerik's WPF controls: a WPF context menu, attached to an element through
' RadContextMenu.ContextMenu.
Imports System.Windows.Media
Imports Telerik.Windows

''' <summary>A context menu. Opening comes before it opens, over the element that was clicked; a
''' handler that sets Handled keeps it closed.</summary>
Public Class RadContextMenu
    Inherits ContextMenu

    Public Shared Shadows ReadOnly ContextMenuProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ContextMenu", GetType(RadContextMenu), GetType(RadContextMenu), New PropertyMetadata(Nothing, AddressOf OnContextMenuChanged))

    Private m_ClickedElement As DependencyObject

    Public Event Opening As RadRoutedEventHandler

    Public Shared Function GetContextMenu(element As DependencyObject) As RadContextMenu
        Return CType(element.GetValue(ContextMenuProperty), RadContextMenu)
    End Function

    Public Shared Sub SetContextMenu(element As DependencyObject, value As RadContextMenu)
        element.SetValue(ContextMenuProperty, value)
    End Sub

    ''' <summary>The element of type T that was clicked to open the menu, or the nearest one holding it.</summary>
    Public Function GetClickedElement(Of T As Class)() As T
        Dim Element As DependencyObject = m_ClickedElement
        Do While Element IsNot Nothing AndAlso TypeOf Element IsNot T
            Element = If(TypeOf Element Is Visual, VisualTreeHelper.GetParent(Element), LogicalTreeHelper.GetParent(Element))
        Loop
        Return TryCast(Element, T)
    End Function

    Private Shared Sub OnContextMenuChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Element = DirectCast(d, FrameworkElement)
        Dim Menu = DirectCast(e.NewValue, RadContextMenu)
        Element.ContextMenu = Menu
        If Menu IsNot Nothing Then AddHandler Element.ContextMenuOpening, AddressOf Menu.OnTargetOpening
    End Sub

    Private Sub OnTargetOpening(sender As Object, e As ContextMenuEventArgs)
        m_ClickedElement = TryCast(e.OriginalSource, DependencyObject)
        Dim Args As New RadRoutedEventArgs(ContextMenuOpeningEvent, Me)
        RaiseEvent Opening(Me, Args)
        If Args.Handled Then e.Handled = True
    End Sub
End Class
