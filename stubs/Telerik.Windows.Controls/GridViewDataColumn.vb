' Stand-in for Telerik's WPF controls: a WPF data grid text column.
Imports System.Windows.Data

''' <summary>A column of a RadGridView showing the value DataMemberBinding reads from each item.</summary>
Public Class GridViewDataColumn
    Inherits DataGridTextColumn

    Public Property DataMemberBinding As BindingBase
        Get
            Return Binding
        End Get
        Set(value As BindingBase)
            Binding = value
        End Set
    End Property
End Class
