Imports System.Runtime.Serialization
''' <summary>
''' What the action on one path did: bytes copied and processed, files and folders, and the hash
''' of the data.
''' </summary>
<DataContract>
Public Class CopyStats
    <DataMember(Order:=1)> Public Property BytesCopied As Long
    <DataMember(Order:=2)> Public Property BytesFromLocal As Long
    <DataMember(Order:=3)> Public Property BytesProcessedAllStreams As Long
    <DataMember(Order:=4)> Public Property BytesProcessedDataStream As Long
    <DataMember(Order:=5)> Public Property NumFiles As Integer
    <DataMember(Order:=6)> Public Property NumFolders As Integer
    <DataMember(Order:=7)> Public Property HashValue As Byte()
    ''' <summary>The hash algorithm of HashValue.</summary>
    <DataMember(Order:=8)> Public Property HashProvider As Integer
    <DataMember(Order:=9)> Public Property BlocksCopied As Long
    <DataMember(Order:=10)> Public Property DataBlocks As Long
    <DataMember(Order:=11)> Public Property DataBytes As Long
    ''' <summary>Blocks and bytes sent as deltas of a seed file rather than as data.</summary>
    <DataMember(Order:=12)> Public Property DeltaBlocks As Long
    <DataMember(Order:=13)> Public Property DeltaBytes As Long

    Public Function Clone() As CopyStats
        Return DirectCast(MemberwiseClone(), CopyStats)
    End Function
End Class
