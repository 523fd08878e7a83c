Imports System.Runtime.Serialization
''' <summary>
''' A request between file I/O services for the parts of a file that differ from a seed file: the
''' kind of request, the signature level, and the needs (offset and length pairs, 8 bytes each).
''' </summary>
<DataContract>
Public Class DeltaRequest

    Public Enum RequestTypes As Integer
        None = 0
        DeltaGetSeed = 1
        DeltaCopy = 2
        LastPassGetSeed = 3
        CalculatingNeeds = 4
    End Enum

    <Flags>
    Public Enum DeltaRequestFlags As Integer
        None = 0
        ReturnSourceAllways = 1
        ForceEofFlag = 2
        GetSeedQueueFull = 4
        GetDataBuffers = 8
        CheckCompressed = 16
    End Enum

    <DataMember(Order:=1)> Public Property StartDeltaReqId As Guid
    <DataMember(Order:=2)> Public Property RequestType As RequestTypes
    <DataMember(Order:=3)> Public Property Flags As DeltaRequestFlags
    <DataMember(Order:=4)> Public Property SignatureLevel As Integer
    <DataMember(Order:=5)> Public Property Needs As Byte()
    <DataMember(Order:=6)> Public Property NeedsCount As Integer
    <DataMember(Order:=7)> Public Property BytesCopied As Long
    ''' <summary>Counts the messages of the request, so a stalled one can be told apart.</summary>
    <DataMember(Order:=8)> Public Property ActivityCounter As Integer
End Class
