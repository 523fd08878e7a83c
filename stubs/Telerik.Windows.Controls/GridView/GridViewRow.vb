' Stand-in for Telerik's WPF controls: a data row of a RadGridView.
Namespace GridView
    ''' <summary>The row of one item of a RadGridView.</summary>
    Public Class GridViewRow
        Inherits GridViewRowItem
    End Class
End Namespace
