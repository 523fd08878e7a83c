Imports System.Runtime.Serialization
''' <summary>
''' Asks a file I/O service for the progress of its copies: of one job, or, with no JobId, of the
''' jobs started from it.
''' </summary>
<DataContract>
Public Class CopyProgressRequest
    <DataMember(Order:=1)> Public Property JobId As Guid

    Public Overrides Function ToString() As String
        Return "CopyProgressRequest JobId=" & JobId.ToString
    End Function
End Class
