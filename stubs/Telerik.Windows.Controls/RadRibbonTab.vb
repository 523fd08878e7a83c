' Stand-in for Telerik's WPF controls: a tab of a ribbon, a WPF tab item showing its groups in a row.
Imports System.Windows.Markup

''' <summary>A tab of a RadRibbonView; Items are its RadRibbonGroups.</summary>
<ContentProperty("Items")>
Public Class RadRibbonTab
    Inherits TabItem

    Private ReadOnly m_Groups As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = m_Groups
    End Sub

    Public ReadOnly Property Items As UIElementCollection
        Get
            Return m_Groups.Children
        End Get
    End Property
End Class
