' Stand-in for Telerik's WPF controls: a WPF text box that shows a watermark while it is empty.
''' <summary>A text box; WatermarkContent shows while it is empty (Themes/Generic.xaml).</summary>
Public Class RadWatermarkTextBox
    Inherits TextBox

    Public Shared ReadOnly WatermarkContentProperty As DependencyProperty =
        DependencyProperty.Register("WatermarkContent", GetType(Object), GetType(RadWatermarkTextBox))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RadWatermarkTextBox), New FrameworkPropertyMetadata(GetType(RadWatermarkTextBox)))
    End Sub

    Public Property WatermarkContent As Object
        Get
            Return GetValue(WatermarkContentProperty)
        End Get
        Set(value As Object)
            SetValue(WatermarkContentProperty, value)
        End Set
    End Property
End Class
