Partial Public Class FileTaskRequest
    Public Sub New()
    End Sub

    ''' <summary>A request with NumPaths action paths, each knowing its place.</summary>
    Public Sub New(NumPaths As Integer)
        ActionPaths = Enumerable.Range(0, NumPaths).Select(Function(i) New ActionPath With {.IdxPath = i}).ToArray
    End Sub

    ''' <summary>The request itself, for a With block that hands it on.</summary>
    Public Function Self() As FileTaskRequest
        Return Me
    End Function
End Class
