' Stand-in for Telerik's WPF controls: a WPF content control that covers its content with BusyContent
' while IsBusy (Themes/Generic.xaml).
''' <summary>Shows its content; while IsBusy, BusyContent covers it and the content takes no input.</summary>
Public Class RadBusyIndicator
    Inherits ContentControl

    Public Shared ReadOnly IsBusyProperty As DependencyProperty =
        DependencyProperty.Register("IsBusy", GetType(Boolean), GetType(RadBusyIndicator), New PropertyMetadata(False))
    Public Shared ReadOnly BusyContentProperty As DependencyProperty =
        DependencyProperty.Register("BusyContent", GetType(Object), GetType(RadBusyIndicator))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RadBusyIndicator), New FrameworkPropertyMetadata(GetType(RadBusyIndicator)))
    End Sub

    Public Property IsBusy As Boolean
        Get
            Return CBool(GetValue(IsBusyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsBusyProperty, value)
        End Set
    End Property

    Public Property BusyContent As Object
        Get
            Return GetValue(BusyContentProperty)
        End Get
        Set(value As Object)
            SetValue(BusyContentProperty, value)
        End Set
    End Property
End Class
