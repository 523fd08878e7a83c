' Stand-in for Telerik's WPF controls: a WPF data grid whose rows can show a child template, with
' Telerik's selection event and list of selected items.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows.Media
Imports Telerik.Windows.Controls.GridView

''' <summary>A grid. SelectedItems follows the selection both ways; SelectionChanged follows each change of
''' it. A grid with a HierarchyChildTemplate shows it under each row that is expanded (row details);
''' ParentRow is, for a grid shown that way, the row it belongs to. RowIndicatorVisibility shows or hides
''' the row headers.</summary>
Public Class RadGridView
    Inherits DataGrid

    Public Shared ReadOnly ShowGroupPanelProperty As DependencyProperty =
        DependencyProperty.Register("ShowGroupPanel", GetType(Boolean), GetType(RadGridView), New PropertyMetadata(True))
    Public Shared ReadOnly RowIndicatorVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("RowIndicatorVisibility", GetType(Visibility), GetType(RadGridView), New PropertyMetadata(Visibility.Visible, AddressOf OnRowIndicatorVisibilityChanged))

    Private m_Syncing As Boolean

    Public Shadows Event SelectionChanged As EventHandler(Of SelectionChangeEventArgs)

    Public Shadows ReadOnly Property SelectedItems As New ObservableCollection(Of Object)

    Public ReadOnly Property ChildTableDefinitions As New ObservableCollection(Of GridViewTableDefinition)

    Public Sub New()
        AddHandler SelectedItems.CollectionChanged, AddressOf OnSelectedItemsChanged
    End Sub

    ''' <summary>Grouping is not offered, so the group panel never shows.</summary>
    Public Property ShowGroupPanel As Boolean
        Get
            Return CBool(GetValue(ShowGroupPanelProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowGroupPanelProperty, value)
        End Set
    End Property

    Public Property RowIndicatorVisibility As Visibility
        Get
            Return CType(GetValue(RowIndicatorVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(RowIndicatorVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>The template shown under an expanded row.</summary>
    Public Property HierarchyChildTemplate As DataTemplate
        Get
            Return RowDetailsTemplate
        End Get
        Set(value As DataTemplate)
            RowDetailsTemplate = value
            RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed
        End Set
    End Property

    ''' <summary>The row of the grid whose HierarchyChildTemplate shows this grid.</summary>
    Public ReadOnly Property ParentRow As GridViewRow
        Get
            Dim Element As DependencyObject = VisualTreeHelper.GetParent(Me)
            Do While Element IsNot Nothing AndAlso TypeOf Element IsNot GridViewRow
                Element = VisualTreeHelper.GetParent(Element)
            Loop
            Return TryCast(Element, GridViewRow)
        End Get
    End Property

    Public Sub ExpandAllHierarchyItems()
        RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Visible
    End Sub

    Public Sub CollapseAllHierarchyItems()
        RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed
    End Sub

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return New GridViewRow
    End Function

    Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
        Return TypeOf item Is GridViewRow
    End Function

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        MyBase.OnSelectionChanged(e)
        If Not m_Syncing Then
            m_Syncing = True
            For Each Item As Object In e.RemovedItems
                SelectedItems.Remove(Item)
            Next
            For Each Item As Object In e.AddedItems
                SelectedItems.Add(Item)
            Next
            m_Syncing = False
        End If
        RaiseEvent SelectionChanged(Me, New SelectionChangeEventArgs(Me, e.RemovedItems.Cast(Of Object).ToList, e.AddedItems.Cast(Of Object).ToList))
    End Sub

    ''' <summary>A change made to SelectedItems by the program goes to the grid's selection.</summary>
    Private Sub OnSelectedItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If m_Syncing Then Return
        Dim Selected As IList = MyBase.SelectedItems
        m_Syncing = True
        If e.Action = NotifyCollectionChangedAction.Reset Then UnselectAll()
        If e.OldItems IsNot Nothing Then
            For Each Item As Object In e.OldItems
                Selected.Remove(Item)
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each Item As Object In e.NewItems
                Selected.Add(Item)
            Next
        End If
        m_Syncing = False
    End Sub

    Private Shared Sub OnRowIndicatorVisibilityChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, RadGridView).HeadersVisibility = If(CType(e.NewValue, Visibility) = Visibility.Visible, DataGridHeadersVisibility.All, DataGridHeadersVisibility.Column)
    End Sub
End Class
