' Stand-in for Telerik's WPF controls: a number between Minimum and Maximum on WPF's RangeBase, typed
' in or stepped with two repeat buttons (Themes/Generic.xaml).
Imports System.Windows.Controls.Primitives

''' <summary>A number input. IsInteger rounds the value to a whole number; IsEditable lets it be typed.</summary>
Public Class RadNumericUpDown
    Inherits RangeBase

    Public Shared ReadOnly IsIntegerProperty As DependencyProperty =
        DependencyProperty.Register("IsInteger", GetType(Boolean), GetType(RadNumericUpDown), New PropertyMetadata(False, AddressOf OnIsIntegerChanged))
    Public Shared ReadOnly IsEditableProperty As DependencyProperty =
        DependencyProperty.Register("IsEditable", GetType(Boolean), GetType(RadNumericUpDown), New PropertyMetadata(True))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RadNumericUpDown), New FrameworkPropertyMetadata(GetType(RadNumericUpDown)))
        MaximumProperty.OverrideMetadata(GetType(RadNumericUpDown), New FrameworkPropertyMetadata(Double.MaxValue))
        SmallChangeProperty.OverrideMetadata(GetType(RadNumericUpDown), New FrameworkPropertyMetadata(1.0))
        ValueProperty.OverrideMetadata(GetType(RadNumericUpDown), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Nothing, AddressOf CoerceNumber))
    End Sub

    Public Property IsInteger As Boolean
        Get
            Return CBool(GetValue(IsIntegerProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsIntegerProperty, value)
        End Set
    End Property

    Public Property IsEditable As Boolean
        Get
            Return CBool(GetValue(IsEditableProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsEditableProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        Dim Up = TryCast(GetTemplateChild("PART_Increase"), ButtonBase)
        Dim Down = TryCast(GetTemplateChild("PART_Decrease"), ButtonBase)
        If Up IsNot Nothing Then AddHandler Up.Click, Sub() Value += SmallChange
        If Down IsNot Nothing Then AddHandler Down.Click, Sub() Value -= SmallChange
    End Sub

    ''' <summary>Keeps the value within Minimum and Maximum (RangeBase's own coercion), whole when IsInteger.</summary>
    Private Shared Function CoerceNumber(d As DependencyObject, value As Object) As Object
        Dim Control = DirectCast(d, RadNumericUpDown)
        Dim Number As Double = Math.Max(Control.Minimum, Math.Min(Control.Maximum, CDbl(value)))
        Return If(Control.IsInteger, Math.Round(Number), Number)
    End Function

    Private Shared Sub OnIsIntegerChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        d.CoerceValue(ValueProperty)
    End Sub
End Class
