''' <summary>The trace level of a routine that reports its errors.</summary>
Public Enum MELRADEXAppErrorLevels
    Err = 1
End Enum
