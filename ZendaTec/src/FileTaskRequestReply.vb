Imports System.Runtime.Serialization
''' <summary>
''' The answer of the two-way forms of the file I/O service's one-way operations: it only tells the
''' caller that the request was taken; the result comes back on its own.
''' </summary>
<DataContract>
Public Class FileTaskRequestReply
End Class
