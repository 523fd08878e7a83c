' Stand-in for Telerik's WPF controls: the definition of a grid's child table.
''' <summary>A child table of a RadGridView's rows; its rows show through the grid's HierarchyChildTemplate.</summary>
Public Class GridViewTableDefinition
End Class
