Partial Public Class FileTaskRequest
    ''' <summary>The request itself, for a With block that hands it on.</summary>
    Public Function Self() As FileTaskRequest
        Return Me
    End Function
End Class
