''' <summary>
''' One entry of a folder listing: a file or folder as a find in the folder reports it.
''' </summary>
Public Class MELRADEXFindDataMember
    Public Property FileName As String
End Class
