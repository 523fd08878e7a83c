Imports System.Runtime.Serialization
''' <summary>
''' A block of file data that travels with a file task request between file I/O services.
''' </summary>
<DataContract>
Public Class FileBuffer

    ''' <summary>What a block holds.</summary>
    <Flags>
    Public Enum sectDescFlags As Long
        NoFlags = &H0
        BackupReadBuf = &H1
        Data = &H2
        EndOfChange = &H4
        EndOfCompressedDeltaBlock = &H8
        EndOfStream = &H10
        EntireSeed = &H20
        EofInd = &H40
        ForwardToSeed = &H80
        IsData = &H100
        IsLast = &H200
        LastFileSinceRdcProcessing = &H400
        LastSignatureHeaderBuffer = &H800
        MetaDataRequest = &H1000
        MetaDataResponse = &H2000
        MissingSequence = &H4000
        MissingSequenceRequest = &H8000
        NoReply = &H10000
        NtfsDataFinished = &H20000
        ReadRdcSignatureBuffer = &H40000
        ReducedDataBuffer = &H80000
        [Resume] = &H100000
        ResumeSend = &H200000
        SECT_BACKUPREAD = &H400000
        SECT_FILEDATA = &H800000
        SECT_THIRDPTY = &H1000000
        SECT_VER = &H2000000
        sectBufEOF = &H4000000
        SectorMap = &H8000000
        sectUdpSent = &H10000000
        SessionOrderEof = &H20000000
        SignatureHeaderBuffer = &H40000000
        SourceEncrypted = &H80000000L
        WriteFlush = &H100000000L
        ZLibCompressed = &H200000000L
        EndOfBatchBlock = &H400000000L
        EndOfInputFileDeltaBlock = &H800000000L
        EndOfJournalBlock = &H1000000000L
        ''' <summary>The block holds what a partial read of a compressed (deflated) block gave.</summary>
        DeflatePartialRead = &H8000000000L
        ''' <summary>The bits that mark a block as a header of the file's signatures.</summary>
        FileHeaderBlockTypes = SignatureHeaderBuffer Or LastSignatureHeaderBuffer
    End Enum

    ''' <summary>Further bits of BlockType.</summary>
    Public Enum FileBufferTypes As Long
        ''' <summary>The block goes to a mirror destination of the copy.</summary>
        MirrorBufferInternal = &H2000000000L
    End Enum

    <DataMember(Order:=1)> Public Property SequenceNumber As Long
    <DataMember(Order:=2)> Public Property BlockType As sectDescFlags
    <DataMember(Order:=3)> Public Property BlockOffset As Long
    <DataMember(Order:=4)> Public Property Buffer As Byte()
    <DataMember(Order:=5)> Public Property BufferOffset As Integer
    <DataMember(Order:=6)> Public Property DataInBuffer As Integer
    <DataMember(Order:=7)> Public Property HeaderBytesInBuffer As Integer
    <DataMember(Order:=8)> Public Property BytesProcessed As Long
    <DataMember(Order:=9)> Public Property StreamId As Integer
    <DataMember(Order:=10)> Public Property StreamName As String = ""
    <DataMember(Order:=11)> Public Property SignatureRecursionLevel As Integer

    ''' <summary>A copy with its own data.</summary>
    Public Function Clone() As FileBuffer
        Dim Copy As FileBuffer = DirectCast(MemberwiseClone(), FileBuffer)
        If Buffer IsNot Nothing Then Copy.Buffer = DirectCast(Buffer.Clone, Byte())
        Return Copy
    End Function
End Class
