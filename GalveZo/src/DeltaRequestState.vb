''' <summary>
''' A delta request from one destination that a source task is answering: the request, the need (file chunk)
''' being read and compressed, and where the replies go.
''' </summary>
Friend Class DeltaRequestState
    Public Property DeltaRequestNowProcessing As ZendaTec.DeltaRequest
    Public Property CurrentNeed As NeedCopyState
    ''' <summary>The request that carries the data blocks back, while it fills.</summary>
    Public Property DeltaFileRequest As ZendaTec.FileTaskRequest
    Public Property DestComServerName As String
    Public Property DestServiceAccessName As String
    Public Property DestTaskId As Guid
    ''' <summary>Sequence number of the last block returned.</summary>
    Public Property LastDeltaBlockSeq As Integer
    ''' <summary>Where the next block's data starts in the file.</summary>
    Public Property NextOutputOffset As Long
    ''' <summary>The file bytes the compressed block being filled stands for.</summary>
    Public Property LogicalBytesInCompressedBlock As Long
    ''' <summary>Blocks sent back since the request came; every so many, the sender waits for the destination's reply.</summary>
    Public Property BufferSentCount As Integer
    Public Property WaitingForBufferReply As Boolean
End Class
