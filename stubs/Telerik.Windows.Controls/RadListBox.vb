' Stand-in for Telerik's WPF controls: a WPF list box.
''' <summary>A list box.</summary>
Public Class RadListBox
    Inherits ListBox
End Class
