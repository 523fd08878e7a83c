' Stand-in for Telerik's WPF controls: a date and time typed into a WPF text box, shown in the format
' SelectedValueFormat names.
''' <summary>A date and time input. SelectedValue is the value; the text shows it as SelectedValueFormat
''' says (LongTime, ShortTime, LongDate, ShortDate, or date and time), and text typed in that the current
''' culture reads as a date and time becomes the value when the input loses focus.</summary>
Public Class RadDateTimePicker
    Inherits TextBox

    Public Shared ReadOnly SelectedValueProperty As DependencyProperty =
        DependencyProperty.Register("SelectedValue", GetType(Date?), GetType(RadDateTimePicker),
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged))

    Public Property SelectedValue As Date?
        Get
            Return CType(GetValue(SelectedValueProperty), Date?)
        End Get
        Set(value As Date?)
            SetValue(SelectedValueProperty, value)
        End Set
    End Property

    ''' <summary>The culture's format that input is read in (CurrentCultureLongTime, ...).</summary>
    Public Property DateTimeInputFormat As String = ""

    ''' <summary>LongTime, ShortTime, LongDate, ShortDate; anything else shows date and time.</summary>
    Public Property SelectedValueFormat As String
        Get
            Return m_SelectedValueFormat
        End Get
        Set(value As String)
            m_SelectedValueFormat = value
            ShowValue()
        End Set
    End Property
    Private m_SelectedValueFormat As String = ""

    Private ReadOnly Property FormatString As String
        Get
            Select Case SelectedValueFormat
                Case "LongTime" : Return "T"
                Case "ShortTime" : Return "t"
                Case "LongDate" : Return "D"
                Case "ShortDate" : Return "d"
                Case Else : Return "G"
            End Select
        End Get
    End Property

    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, RadDateTimePicker).ShowValue()
    End Sub

    Private Sub ShowValue()
        Text = If(SelectedValue.HasValue, SelectedValue.Value.ToString(FormatString), "")
    End Sub

    Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
        MyBase.OnLostFocus(e)
        Dim Value As Date
        If Text.Trim.Length = 0 Then
            SelectedValue = Nothing
        ElseIf Date.TryParse(Text, Value) Then
            ' A time alone keeps the date of the value it changes.
            If SelectedValueFormat.EndsWith("Time") AndAlso SelectedValue.HasValue Then Value = SelectedValue.Value.Date + Value.TimeOfDay
            SelectedValue = Value
        Else
            ShowValue()
        End If
    End Sub
End Class
