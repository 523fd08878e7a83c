' Stand-in for Telerik's WPF controls: a WPF text box for a date and time.
''' <summary>A text input of a date and time.</summary>
Public Class RadMaskedDateTimeInput
    Inherits TextBox
End Class
