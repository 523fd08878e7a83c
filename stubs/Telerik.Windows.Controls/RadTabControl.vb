' Stand-in for Telerik's WPF controls: a WPF tab control whose selection can be refused.
''' <summary>A tab control. PreviewSelectionChanged comes before a change of tab; a handler that sets
''' Handled keeps the tab that was selected. SelectionChanged follows a change that was kept.</summary>
Public Class RadTabControl
    Inherits TabControl

    Private m_Reverting As Boolean

    Public Event PreviewSelectionChanged As RadSelectionChangedEventHandler
    Public Shadows Event SelectionChanged As RadSelectionChangedEventHandler

    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        If m_Reverting Then Return
        Dim Preview As New RadSelectionChangedEventArgs(Primitives.Selector.SelectionChangedEvent, e.RemovedItems, e.AddedItems)
        RaiseEvent PreviewSelectionChanged(Me, Preview)
        If Preview.Handled AndAlso e.RemovedItems.Count > 0 Then
            m_Reverting = True
            SelectedItem = e.RemovedItems(0)
            m_Reverting = False
            Return
        End If
        MyBase.OnSelectionChanged(e)
        RaiseEvent SelectionChanged(Me, New RadSelectionChangedEventArgs(Primitives.Selector.SelectionChangedEvent, e.RemovedItems, e.AddedItems))
    End Sub
End Class
