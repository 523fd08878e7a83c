' Stand-in for Telerik's WPF controls: a WPF tree view item that can load its children on demand.
''' <summary>An item of a RadTreeView. Item is the data it shows; IsLoadOnDemandEnabled set to False
''' stops LoadOnDemand for it.</summary>
Public Class RadTreeViewItem
    Inherits TreeViewItem

    Public Property IsLoadOnDemandEnabled As Boolean = True

    Public ReadOnly Property Item As Object
        Get
            Dim Parent = ItemsControl.ItemsControlFromItemContainer(Me)
            Return If(Parent Is Nothing, DataContext, Parent.ItemContainerGenerator.ItemFromContainer(Me))
        End Get
    End Property

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New RadTreeViewItem
    End Function

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is RadTreeViewItem
    End Function

    Protected Overrides Sub OnExpanded(e As RoutedEventArgs)
        MyBase.OnExpanded(e)
        Dim Tree As DependencyObject = Me
        Do While Tree IsNot Nothing AndAlso TypeOf Tree IsNot RadTreeView
            Tree = ItemsControl.ItemsControlFromItemContainer(Tree)
        Loop
        If Tree IsNot Nothing AndAlso DirectCast(Tree, RadTreeView).IsLoadOnDemandEnabled AndAlso IsLoadOnDemandEnabled Then
            Me.RaiseEvent(New Telerik.Windows.RadRoutedEventArgs(RadTreeView.LoadOnDemandEvent, Me))
        End If
    End Sub
End Class
