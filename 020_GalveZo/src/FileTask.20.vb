Imports ZendaTec
Imports DorleTra

Partial Friend Class FileTask
    Implements IDisposable


    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
