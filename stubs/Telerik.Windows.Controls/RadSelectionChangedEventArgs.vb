' Stand-in for Telerik's WPF controls: the arguments of a tab control's selection events.
''' <summary>Arguments of RadTabControl's PreviewSelectionChanged and SelectionChanged.</summary>
Public Class RadSelectionChangedEventArgs
    Inherits SelectionChangedEventArgs

    Public Sub New(id As RoutedEvent, removedItems As IList, addedItems As IList)
        MyBase.New(id, removedItems, addedItems)
    End Sub
End Class

Public Delegate Sub RadSelectionChangedEventHandler(sender As Object, e As RadSelectionChangedEventArgs)
