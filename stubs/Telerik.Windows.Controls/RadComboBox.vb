' Stand-in for Telerik's WPF controls: a WPF combo box.
''' <summary>A combo box.</summary>
Public Class RadComboBox
    Inherits ComboBox
End Class
