' Stand-in for Telerik's WPF controls: a row of a RadGridView, on WPF's data grid row.
Namespace GridView
    ''' <summary>A row of a RadGridView; GridViewDataControl is the grid that holds it.</summary>
    Public MustInherit Class GridViewRowItem
        Inherits DataGridRow

        Public ReadOnly Property GridViewDataControl As RadGridView
            Get
                Return TryCast(ItemsControl.ItemsControlFromItemContainer(Me), RadGridView)
            End Get
        End Property
    End Class
End Namespace
