''' <summary>
''' Declares the application class with no members or behavior of its own.
''' </summary>
Public Class Application

End Class
