''' <summary>The data buffers of file copies: GetBuffer hands out a buffer whose upper bound is the size asked for, ReleaseBuffer takes it back.</summary>
Public Class BufferManager
    ''' <param name="UpperBound">The highest index the buffer must have.</param>
    ''' <param name="Clear">True when the buffer must hold zeros; a new buffer always does.</param>
    Public Shared Function GetBuffer(UpperBound As Integer, Optional Clear As Boolean = False) As Byte()
        Return New Byte(Math.Max(UpperBound, 0)) {}
    End Function

    ''' <summary>Ends the use of a buffer; it is no longer read or written.</summary>
    Public Shared Sub ReleaseBuffer(Buffer As Byte())
    End Sub
End Class
