''' <summary>What an agent's file I/O service keeps for all the computers it works with.</summary>
Partial Public Class ComServiceSet
    ''' <summary>The most bytes a millisecond all copies together may send; 0 for no limit.</summary>
    Public Property SystemLimitBytesPerMS As Long
    ''' <summary>The share of the network all copies together may take, 1 for all of it.</summary>
    Public Property SystemLimitPercentOfNet As Double = 1

    ''' <summary>Ends the use of the data buffers a request carries.</summary>
    Public Sub ReleaseBuffers(Request As FileTaskRequest)
        If Request.Buffer IsNot Nothing Then BufferManager.ReleaseBuffer(Request.Buffer.Buffer)
        If Request.FileBuffers IsNot Nothing Then
            For Each Buffer As FileBuffer In Request.FileBuffers
                If Buffer IsNot Nothing Then BufferManager.ReleaseBuffer(Buffer.Buffer)
            Next
        End If
    End Sub
End Class
