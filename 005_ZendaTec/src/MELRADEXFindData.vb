''' <summary>
''' A folder listing: the entries a find in one folder reports.
''' </summary>
Public Class MELRADEXFindData
End Class
