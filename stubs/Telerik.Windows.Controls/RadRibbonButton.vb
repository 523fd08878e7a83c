' Stand-in for Telerik's WPF controls: a ribbon button, a WPF button showing Text.
''' <summary>A ribbon button: Text is what it shows; a Large one is drawn taller.</summary>
Public Class RadRibbonButton
    Inherits Button

    Public Property Text As String
        Get
            Return CStr(Content)
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    Public Property Size As ButtonSize
        Get
            Return m_Size
        End Get
        Set(value As ButtonSize)
            m_Size = value
            MinHeight = If(value = ButtonSize.Large, 48, 0)
        End Set
    End Property
    Private m_Size As ButtonSize = ButtonSize.Medium
End Class
