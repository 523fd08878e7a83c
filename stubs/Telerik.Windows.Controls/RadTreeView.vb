' Stand-in for Telerik's WPF controls: a WPF tree view with a selection event, a list of the selected
' items and loading on demand.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows

''' <summary>A tree view. SelectionChanged follows each change of the selected item, which SelectedItems
''' holds. With IsLoadOnDemandEnabled, expanding an item raises LoadOnDemand from it (OriginalSource is
''' the RadTreeViewItem), unless the item has load on demand turned off.</summary>
Public Class RadTreeView
    Inherits TreeView

    Public Shared ReadOnly IsLoadOnDemandEnabledProperty As DependencyProperty =
        DependencyProperty.Register("IsLoadOnDemandEnabled", GetType(Boolean), GetType(RadTreeView), New PropertyMetadata(False))
    Public Shared ReadOnly LoadOnDemandEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("LoadOnDemand", RoutingStrategy.Bubble, GetType(RadRoutedEventHandler), GetType(RadTreeView))

    Public Event SelectionChanged As SelectionChangedEventHandler

    Public ReadOnly Property SelectedItems As New ObservableCollection(Of Object)

    Public Property IsLoadOnDemandEnabled As Boolean
        Get
            Return CBool(GetValue(IsLoadOnDemandEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsLoadOnDemandEnabledProperty, value)
        End Set
    End Property

    Public Custom Event LoadOnDemand As RadRoutedEventHandler
        AddHandler(value As RadRoutedEventHandler)
            Me.AddHandler(LoadOnDemandEvent, value)
        End AddHandler
        RemoveHandler(value As RadRoutedEventHandler)
            Me.RemoveHandler(LoadOnDemandEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RadRoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>The container of item at any depth of the tree, or Nothing when it is not generated.</summary>
    Public Function ContainerFromItemRecursive(item As Object) As RadTreeViewItem
        Return FindContainer(Me, item)
    End Function

    Private Shared Function FindContainer(Parent As ItemsControl, item As Object) As RadTreeViewItem
        Dim Found = TryCast(Parent.ItemContainerGenerator.ContainerFromItem(item), RadTreeViewItem)
        If Found IsNot Nothing Then Return Found
        For Each Child As Object In Parent.Items
            Dim ChildContainer = TryCast(Parent.ItemContainerGenerator.ContainerFromItem(Child), ItemsControl)
            If ChildContainer IsNot Nothing Then Found = FindContainer(ChildContainer, item)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New RadTreeViewItem
    End Function

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is RadTreeViewItem
    End Function

    Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
        MyBase.OnSelectedItemChanged(e)
        Dim Removed As New List(Of Object)(SelectedItems)
        Dim Added As New List(Of Object)
        SelectedItems.Clear()
        If e.NewValue IsNot Nothing Then
            SelectedItems.Add(e.NewValue)
            Added.Add(e.NewValue)
        End If
        RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(Selector.SelectionChangedEvent, Removed, Added))
    End Sub
End Class
