' Stand-in for Telerik's WPF controls: the arguments of a grid's SelectionChanged.
Imports Telerik.Windows

''' <summary>Arguments of RadGridView.SelectionChanged; Source is the grid.</summary>
Public Class SelectionChangeEventArgs
    Inherits RadRoutedEventArgs

    Public Sub New(source As Object, removedItems As IList(Of Object), addedItems As IList(Of Object))
        MyBase.New(Primitives.Selector.SelectionChangedEvent, source)
        Me.RemovedItems = removedItems
        Me.AddedItems = addedItems
    End Sub

    Public ReadOnly Property AddedItems As IList(Of Object)
    Public ReadOnly Property RemovedItems As IList(Of Object)
End Class
