' Stand-in for Telerik's WPF controls: a WPF menu item, or a separator line.
''' <summary>A menu item; with IsSeparator it is drawn as a separator line.</summary>
Public Class RadMenuItem
    Inherits MenuItem

    Public Property IsSeparator As Boolean
        Get
            Return m_IsSeparator
        End Get
        Set(value As Boolean)
            m_IsSeparator = value
            If value Then
                Template = New ControlTemplate(GetType(MenuItem)) With {.VisualTree = New FrameworkElementFactory(GetType(Separator))}
                Focusable = False
            End If
        End Set
    End Property
    Private m_IsSeparator As Boolean
End Class
