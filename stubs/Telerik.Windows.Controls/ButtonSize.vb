' Stand-in for Telerik's WPF controls: the size of a ribbon button.
''' <summary>How large a RadRibbonButton is drawn.</summary>
Public Enum ButtonSize
    Small
    Medium
    Large
End Enum
