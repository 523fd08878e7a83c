Imports ZendaTec

Partial Friend Class FileIOItem

    ''' <summary>Write run asynchronously, one call for each destination of a block.</summary>
    Public Delegate Function AsyncWrite(ByVal Buffer As Byte(), ByVal NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByVal TaskId As Guid,
                                        ByVal BlockType As FileBuffer.sectDescFlags, ByVal SequenceNumber As Long, ByRef HdrBytesInBuffer As Integer) As Boolean

End Class
